' Builds a pro forma invoice as a PDF with the Siberix report library and gives the caller an
' encrypted path to the file. GeneraStampa opens two ODBC connections, loads the invoice header
' and the customer record, picks an Italian or English label dictionary, then calls PDF. PDF lays
' out one A4 section with a kernel-drawn page header, a numbered footer and a body container.
' PDF_Body fills that container in a fixed order: document header block, line table, totals table.
' The line step fills a Hashtable of taxable amounts per VAT code that the totals step reads for
' tax, grand total and computed deadlines, so that order must hold. Every step logs its exception
' and rethrows it, and GeneraStampa then returns an empty string instead of a path.
Imports TelnoVan.Extensions

''' <summary>
''' An instance keeps the per-login helpers and decimal settings set in the constructor, plus the
''' Language dictionary that GeneraStampa chooses for each print. The private PDF methods read those
''' fields directly and receive everything else as arguments. They therefore depend on GeneraStampa
''' having set Language earlier in the same call.
''' </summary>
Public Class Base_FatturaProforma
#Region "Costruttore"

    ''' <summary>
    ''' The login structure is handed to every kernel helper built in this class. Its Utente value
    ''' tags every log record the catch blocks write. Its two connection strings are read only in
    ''' GeneraStampa, one for each ODBC connection.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' One shared Utility instance, built from Login, serves dictionary loading, path building, the
    ''' GetCodeValue table lookups, date checks, encryption of the output path and logging, for
    ''' every method of the class.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Language is assigned only inside GeneraStampa, after the customer has been loaded, and maps
    ''' label keys to display texts. The PDF methods index it directly or call Translate on it, so
    ''' it must be set before any of them runs.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Passed unchanged as the location argument of Utility.GetDictionary each time GeneraStampa
    ''' loads the label dictionary.
    ''' </summary>
    Private IndirizzoDictionary As String

    ''' <summary>
    ''' Both kernel helpers are created once per instance with the same Login and are shared by
    ''' GeneraStampa and the PDF methods. PDF_Body_RigheDoc_Dati declares its own local
    ''' FunzioniElementi, which hides this field inside that method.
    ''' </summary>
    Private FunzioniFattureProforma As PWKernel.FunzioniFattureProforma
    Private FunzioniElementi As PWKernel.FunzioniElementi
    ''' <summary>
    ''' These counts feed the "N" format specifier. NumeroDecimaliValori drives prices and line
    ''' amounts, NumeroDecimaliQuantita drives quantities, and NumeroDecimaliSconti drives discount
    ''' percentages. Example: with NumeroDecimaliQuantita = 3, a quantity of 2.5 prints as "2.500",
    ''' using the current culture's decimal mark.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer

    ''' <summary>
    ''' Any of the three keys may be absent: each decimal setting starts at 2 and is replaced only
    ''' by a nonblank entry. The dictionary itself must not be Nothing, because ContainsKey is
    ''' called on it directly.
    ''' </summary>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, IndirizzoDictionaryValue As String, ListaParametri As Dictionary(Of String, String))

        Login = LoginValue
        ' Utility is built from the same login the kernel helpers receive, so dictionary, path and
        ' lookup calls all run in that user's context.
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)

        NumeroDecimaliValori = 2
        ' Appending "" turns a Nothing entry into an empty string, so Trim cannot fail, and a
        ' blank entry keeps the default. A nonblank entry must be whole-number text: Integer.Parse
        ' throws on "2.5" or "abc". The constructor has no catch, so that exception reaches
        ' whoever creates the object. Example: "4" makes prices and line amounts print with four
        ' decimals.
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then
            NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
        End If
        NumeroDecimaliQuantita = 2
        ' The quantity setting follows the same rules. It drives the quantity column of the
        ' service lines and the child quantities of an exploded bill of materials.
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
            NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
        End If
        NumeroDecimaliSconti = 2
        ' The discount setting is read only where the three discount percentages of a line are
        ' joined into the discount cell.
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then
            NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
        End If
        ' The totals count is set to 2 with no lookup in ListaParametri, so no parameter can
        ' change it.
        NumeroDecimaliTotali = 2

    End Sub

#End Region

#Region "Public"

    ''' <summary>
    ''' ChiaveFattura is the key of the pro forma header to print. The result is Utility.CryptData
    ''' applied to the full path of the written PDF, and an empty string means the print failed. The
    ''' reason for a failure is only in the log, because every exception, including the two raised
    ''' here with message keys, is caught below.
    ''' </summary>
    Public Function GeneraStampa(ChiaveFattura As Integer) As String
        Dim GeneraStampaRet As String = ""
        ' Both connections are created before the Try so the Finally block can reach them.
        ' Whichever one was opened is closed there, even when the failure happens between the two
        ' Open calls.
        Dim DbMetadata As New Odbc.OdbcConnection
        Dim DBData As New Odbc.OdbcConnection

        Try
            ' DbMetadata takes the company database string and DBData takes Login.DBString; the
            ' order in which they are passed to PDF decides which part of the report reads which
            ' database.
            DbMetadata.ConnectionString = Login.DBAziendaString
            DbMetadata.Open()

            ' Both connections stay open for the whole layout, because the PDF methods run queries
            ' and code lookups while they add rows.
            DBData.ConnectionString = Login.DBString
            DBData.Open()

            ' The header is read through the company connection. A Chiave of zero or less counts
            ' as "not found" and becomes an exception whose message is the key
            ' "er_RecuperaTestataFatturaProforma"; the catch below logs it and returns an empty
            ' string.
            Dim TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DbMetadata, ChiaveFattura)
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma")

            ' The customer is loaded from the header's IntestatarioOriginale code in the default
            ' address mode, and the billing block later takes Indirizzi(0) from this result. A
            ' blank Codice counts as not found and stops the print, just like a missing header.
            Dim DatiSoggetto As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinito, True, True, False, False, False)
            If DatiSoggetto.Codice.Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            ' Nation 0 or 82 loads the "it" dictionary and any other nation loads "en", both with
            ' the "application" argument and IndirizzoDictionary. The language therefore follows
            ' the customer record, not the login, and is chosen again on every print.
            If DatiSoggetto.Nazione = 0 OrElse DatiSoggetto.Nazione = 82 Then
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            End If

            ' Slashes in the invoice number are replaced because a "/" would act as a folder
            ' separator in the path. Example: number "15/A" gives "FTP_15_A_", then the raw
            ' DataFattura text, then ".pdf". Printing the same invoice twice produces the same
            ' file name.
            Dim NomeFileHTML As String = "FTP_" & TestataFattura.NumeroFattura.Replace("/", "_") & "_" & TestataFattura.DataFattura & ".pdf"

            ' The file name is appended directly to the string CreatePath returns for the local
            ' temporary folder with the "GENERIC" argument; nothing else is added between them.
            Dim FileGenerato As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathLocaleTemporanea, "GENERIC", "", "", 0, "") & NomeFileHTML

            'ESEMPIO DI USO DEL REPORT DI SIBERIX
            Dim Report As New Siberix.Report.Report()
            ' PDF and each of its sub-steps log their own exceptions and pass them on, so a
            ' failing section reaches the catch below and the report is not published. The company
            ' connection (DBAziendaString) goes first and serves every body query. The
            ' Login.DBString connection goes second and serves only the page header.
            PDF(DbMetadata, DBData, Report, TestataFattura, DatiSoggetto)
            ' Publish runs only after PDF has returned normally. If any section threw, this line
            ' is skipped and this call writes no file.
            Report.Publish(FileGenerato, Siberix.Report.FileFormat.PDF)

            ' Both connections are closed before encryption on the success path. The Finally block
            ' checks State, so it does not close them a second time.
            DbMetadata.Close()
            DBData.Close()

            ' The caller gets CryptData's output for the path rather than the plain path.
            GeneraStampaRet = Utility.CryptData(FileGenerato)
        Catch ex As Exception
            ' Any failure, from an Open call through Publish to CryptData, ends here. It is logged
            ' with the user from Login, and the result becomes an empty string instead of the
            ' exception reaching the caller.
            Utility.LogRecord(ex, Login.Utente)
            GeneraStampaRet = ""
        Finally
            ' Each Close depends on State, so a connection that never opened, or that the success
            ' path already closed, is left alone.
            If DbMetadata.State <> ConnectionState.Closed Then
                DbMetadata.Close()
            End If
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

        ' The return value is the encrypted path on success and "" on any failure; no other value
        ' is possible.
        Return GeneraStampaRet
    End Function


#End Region

#Region "PDF"

    ''' <summary>
    ''' One section holds the whole document. Its A4 portrait format, the kernel header, the
    ''' numbered footer and the body container all hang from it, so they apply to every page the
    ''' body runs onto. Inside this method the company connection arrives as DBData and the
    ''' Login.DBString one as Dbsys.
    ''' </summary>
    Private Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef Dbsys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try
            'INTESTAZIONE
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection()
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            Dim KernelReport As New PWKernel.Report(Login)
            ' The page header is drawn entirely by PWKernel.Report's LT_Header_V, from a new
            ' kernel Report instance built with the same Login.
            KernelReport.LT_Header_V(Section, Dbsys)

            ' The footer and page numbering are attached to the section before the body container
            ' is added; the body itself never touches them.
            PDF_Footer(Section)

            Dim ContainerDati As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            ' The body receives only the company connection, the container, the header and the
            ' customer. Language and the decimal settings reach it through the instance fields.
            PDF_Body(DBData, ContainerDati, TestataFattura, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Throw without an argument rethrows the same exception with its stack trace. Every
            ' nested method does the same and GeneraStampa logs it once more, so a single failure
            ' can appear several times in the log.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' The footer reserves 10 units of height on every page (Repeat = True). The page numbers
    ''' themselves come from the PageNumbering object attached to the section, drawn in 8-point
    ''' black Arial and shifted up by 3 through OffsetY = -3.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim PageStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim PageFooter As Siberix.Report.Section.IFooter = Section.AddFooter()
            PageFooter.Repeat = True
            PageFooter.Height = 10

            Dim Pagehandler As New Siberix.Report.Section.PageNumbering
            ' The template is fixed Italian text and does not go through Language, so English
            ' documents show it too; the two placeholders are filled by the library's page
            ' numbering. Continue = False and SkipFirst = False ask, as the names read, for
            ' numbering that does not carry on from an earlier section and that includes the first
            ' page.
            Pagehandler.Template = "Pagina {0} di {1}"
            Pagehandler.Style = PageStyle
            Pagehandler.OffsetY = -3
            Pagehandler.Continue = False
            Pagehandler.SkipFirst = False
            Section.PageNumbering = Pagehandler
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The outer table TableBody gets one row with one cell, and TableIntestazione sits inside that
    ''' cell. Its repeating header receives the document header block and its rows receive the line
    ''' table. The totals go into a second row of TableBody after that row, so they follow the lines
    ''' rather than repeating on each page.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, Container As Siberix.Report.IContainer, TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try
            'TABELLA PRINCIPALE
            Dim TableBody As Siberix.Report.Table.ITable = Container.AddTable()
            ' Full relative width, with 20 units of spacing at the top and on both sides and 5 at
            ' the bottom.
            TableBody.Width = New Siberix.Report.RelativeWidth(100)
            TableBody.Spacings.Top = 20
            TableBody.Spacings.Right = 20
            TableBody.Spacings.Left = 20
            TableBody.Spacings.Bottom = 5

            ' ListaImponibili maps each VAT code string to a Decimal taxable amount. It starts
            ' empty, PDF_Body_RigheDoc fills it, and only then does PDF_Body_TabellaFooter read
            ' it, so those two calls must keep their order. A Hashtable enumerates in no
            ' guaranteed order, so the VAT rows in the totals may appear in any order.
            Dim ListaImponibili As New Hashtable

            Dim Row As Siberix.Report.Table.IRow = TableBody.AddRow()
            Dim Cella As Siberix.Report.Table.ICell = Row.AddCell()

            'INTESTAZIONE
            Dim TableIntestazione As Siberix.Report.Table.ITable = Cella.AddTable()
            ' Zero spacing makes the header block and the line table sit flush inside the outer
            ' cell, with the outer table's spacing as the only margin.
            TableIntestazione.Spacings.All = 0
            ' The header block goes into TableIntestazione's Header, while PDF_Body_RigheDoc adds
            ' a row to the same table. Header content and row content therefore live in one table,
            ' and the header repeats above the lines on each page.
            PDF_Body_Intestazione(DBData, TableIntestazione, TestataFattura, Intestatario)

            'RIGHE DOCUMENTO
            PDF_Body_RigheDoc(DBData, TableIntestazione, TestataFattura, ListaImponibili)

            'Footer Tabella
            PDF_Body_TabellaFooter(DBData, TableBody, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Writes the repeating header of the outer table. It holds the title, number and date, billing
    ''' and shipping address, customer, reason, payment method, carrier, delivery and shipping
    ''' methods, weight, packages, goods aspect, VAT number and fiscal code. Each Language(key)
    ''' lookup without a ContainsKey check throws when the key is missing, and the catch below then
    ''' passes it on, so no PDF is published.
    ''' </summary>
    Private Sub PDF_Body_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ''HEADER TABELLA
        Try
            'STILI
            Dim StileTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' The title style is 9-point bold, the body style 8-point regular and the small label
            ' style 5-point. The footer declares its own small style at a different size.
            Dim StileHeader As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileBody As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileBodyPiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            ' One text variable is reused for every text block in the first table; each AddText
            ' call replaces the reference, so earlier blocks keep their content.
            Dim TestoDestinatario As Siberix.Report.Text.IText

            '*** HEADER GENERALE TABELLA **
            Dim HeaderTabella As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat = True redraws the whole header block at the top of every page the line table
            ' runs onto.
            HeaderTabella.Repeat = True

            Dim CellaHeaderContainer As Siberix.Report.Table.ICell = HeaderTabella.AddCell
            ' The document kind is read from the TIPOCAUSALE column of an_causaliven for the
            ' header's Causale code, and appending "" turns a missing value into an empty string.
            ' Only "N" changes anything: it prints the fixed text "NOTA ACCREDITO", which is not
            ' taken from Language.
            Dim TipoDocumento As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""

            '*** TABELLA IN CELLA CONTAINER DI HEADER **
            Dim TableHeaderContainer As Siberix.Report.Table.ITable = CellaHeaderContainer.AddTable

            '**** TITOLO DOC
            Dim RowContainer As Siberix.Report.Table.IRow = TableHeaderContainer.AddRow
            '** CELLA CONTENITORE TITOLO
            Dim CellaContainer As Siberix.Report.Table.ICell = RowContainer.AddCell
            ' The title, number and date block takes 40 of the first row, and the address cell
            ' added later in the same row takes the other 60.
            CellaContainer.Width = New Siberix.Report.RelativeWidth(40)
            CellaContainer.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            '** TABELLA IN CELLA **
            Dim TableTitoloDoc As Siberix.Report.Table.ITable = CellaContainer.AddTable

            ' TableTitoloDoc has three rows: the title, then the number and date labels, then
            ' their values. Each pair of cells is split 50/50.
            Dim RowTitolo As Siberix.Report.Table.IRow = TableTitoloDoc.AddRow
            '*** CELLA DEL TITOLO **
            Dim CellaContContainer As Siberix.Report.Table.ICell = RowTitolo.AddCell
            CellaContContainer.Width = New Siberix.Report.RelativeWidth(100)
            CellaContContainer.Paddings.Left = 3

            TestoDestinatario = CellaContContainer.AddText
            TestoDestinatario.Spacings.Bottom = 3
            TestoDestinatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoDestinatario.Style = StileTitolo
            If TipoDocumento = "N" Then
                '***** ES: NOTA ACCREDITO  **
                TestoDestinatario.AddContent("NOTA ACCREDITO")
            Else
                '**** ES: FATTURA *****
                If Language.ContainsKey("jalvevio_fatturaproforma") Then
                    TestoDestinatario.AddContent(Language("jalvevio_fatturaproforma"))
                Else
                    TestoDestinatario.AddContent("FATTURA PROFORMA")
                End If

            End If


            '*** RIGA NUM FATTURA E DATA FATTURA **
            RowTitolo = TableTitoloDoc.AddRow
            CellaContContainer = RowTitolo.AddCell
            CellaContContainer.Paddings.Vertical = 2
            CellaContContainer.Paddings.Horizontal = 3
            CellaContContainer.Width = New Siberix.Report.RelativeWidth(50)
            ' The light gray borders make one framed box: the number label has left, right and top
            ' borders and the number value has left and right. The date label has only a top
            ' border and the date value has none.
            CellaContContainer.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaContContainer.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaContContainer.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoDestinatario = CellaContContainer.AddText
            TestoDestinatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoDestinatario.Style = StileBodyPiccolo
            TestoDestinatario.AddContent(Language("jalvevio_numerofattura"))

            CellaContContainer = RowTitolo.AddCell
            CellaContContainer.Paddings.Vertical = 2
            CellaContContainer.Paddings.Horizontal = 3
            CellaContContainer.Width = New Siberix.Report.RelativeWidth(50)
            CellaContContainer.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoDestinatario = CellaContContainer.AddText
            TestoDestinatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoDestinatario.Style = StileBodyPiccolo
            TestoDestinatario.AddContent(Language("jalvevio_datafattura"))

            RowTitolo = TableTitoloDoc.AddRow
            ' NUMERO
            CellaContContainer = RowTitolo.AddCell
            CellaContContainer.Paddings.Vertical = 2
            CellaContContainer.Paddings.Horizontal = 3
            CellaContContainer.Width = New Siberix.Report.RelativeWidth(50)
            CellaContContainer.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaContContainer.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoDestinatario = CellaContContainer.AddText
            TestoDestinatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoDestinatario.Style = StileBody
            ' The invoice number is printed as stored, slashes included; only the file name
            ' replaces them.
            TestoDestinatario.AddContent(TestataFattura.NumeroFattura)

            '** DATA **
            CellaContContainer = RowTitolo.AddCell
            CellaContContainer.Paddings.Vertical = 2
            CellaContContainer.Paddings.Horizontal = 3
            CellaContContainer.Width = New Siberix.Report.RelativeWidth(50)

            TestoDestinatario = CellaContContainer.AddText
            TestoDestinatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoDestinatario.Style = StileBody
            ' DataFattura is text in yyyyMMdd form. It is shown as day/month/year only when
            ' Utility.IsDate accepts it, otherwise the cell gets a single space. A new
            ' DateTimeFormatInfo gives culture-independent rules for the parse.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                TestoDestinatario.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                TestoDestinatario.AddContent(" ")
            End If

            '** TABELLA INDIRIZZO FATTURA E SPEDIZIONE **
            CellaContainer = RowContainer.AddCell
            ' The address cell takes the remaining 60 of the first row and holds a two-column
            ' table: billing party on the left and shipping address on the right, 50 each.
            CellaContainer.Width = New Siberix.Report.RelativeWidth(60)

            Dim TableIndirizzi As Siberix.Report.Table.ITable = CellaContainer.AddTable

            RowTitolo = TableIndirizzi.AddRow
            '*** INTESTATARIO ***
            CellaContContainer = RowTitolo.AddCell
            CellaContContainer.Paddings.Vertical = 2
            CellaContContainer.Paddings.Horizontal = 3
            CellaContContainer.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaContContainer.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaContContainer.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaContContainer.Width = New Siberix.Report.RelativeWidth(50)

            TestoDestinatario = CellaContContainer.AddText()
            TestoDestinatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoDestinatario.Style = StileBodyPiccolo
            TestoDestinatario.AddContent(Language("jalvevio_intestatario"))

            CellaContContainer = RowTitolo.AddCell
            CellaContContainer.Paddings.Vertical = 2
            CellaContContainer.Paddings.Horizontal = 3
            CellaContContainer.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaContContainer.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaContContainer.Width = New Siberix.Report.RelativeWidth(50)

            TestoDestinatario = CellaContContainer.AddText()
            TestoDestinatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoDestinatario.Style = StileBodyPiccolo
            ' The shipping label uses a key with a different prefix from the other labels, so the
            ' dictionary must contain "htpdoc_indirizzospedizione" as well.
            TestoDestinatario.AddContent(Language("htpdoc_indirizzospedizione"))

            RowTitolo = TableIndirizzi.AddRow
            '*** FATTURA ***
            CellaContContainer = RowTitolo.AddCell
            CellaContContainer.Paddings.Vertical = 2
            CellaContContainer.Paddings.Horizontal = 5
            CellaContContainer.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaContContainer.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaContContainer.Width = New Siberix.Report.RelativeWidth(50)

            TestoDestinatario = CellaContContainer.AddText()
            TestoDestinatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoDestinatario.Style = StileBody

            ' The billing block uses the first entry of the customer's address list, as returned
            ' for the default address mode requested in GeneraStampa.
            Dim DatiIndirizzoFatturazione As PWKernel.FunzioniElementi.AnagraficaIndirizzo = If(Intestatario.Indirizzi.Count > 0, Intestatario.Indirizzi(0), Nothing)
            ' The block has four lines: the company name; street, comma and house number;
            ' postcode, town and province; then the country description found in an_nazioni for
            ' the address's Nazione code. Appending "" turns a Nothing lookup result into an empty
            ' last line.
            Dim TestoLibero As String = Intestatario.RagioneSociale & Environment.NewLine & DatiIndirizzoFatturazione.Via & ", " & DatiIndirizzoFatturazione.Civico
            TestoLibero += Environment.NewLine & DatiIndirizzoFatturazione.CAP & " " & DatiIndirizzoFatturazione.Localita & " " & DatiIndirizzoFatturazione.Provincia
            TestoLibero += Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", DatiIndirizzoFatturazione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
            TestoDestinatario.AddContent(TestoLibero.ToString)

            CellaContContainer = RowTitolo.AddCell
            CellaContContainer.Paddings.Vertical = 2
            CellaContContainer.Paddings.Horizontal = 5
            CellaContContainer.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaContContainer.Width = New Siberix.Report.RelativeWidth(50)

            TestoDestinatario = CellaContContainer.AddText()
            TestoDestinatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoDestinatario.Style = StileBody
            ' IndirizzoAlternativo is text, and a nonblank value greater than 0 is treated as the
            ' key of a separate shipping address. That address is read with
            ' PrelevaAnagraficaIndirizzo and laid out like the billing block under the customer's
            ' company name. For a blank or zero value the right cell repeats the billing text, so
            ' the shipping box always has content.
            If TestataFattura.IndirizzoAlternativo.Trim <> "" AndAlso TestataFattura.IndirizzoAlternativo > 0 Then
                Dim DatiIndirizzoSpedizione As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoAlternativo)
                Dim TestoLiberoSpedizione As String = Intestatario.RagioneSociale & Environment.NewLine & DatiIndirizzoSpedizione.Via & ", " & DatiIndirizzoSpedizione.Civico
                TestoLiberoSpedizione += Environment.NewLine & DatiIndirizzoSpedizione.CAP & " " & DatiIndirizzoSpedizione.Localita & " " & DatiIndirizzoSpedizione.Provincia
                TestoLiberoSpedizione += Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", DatiIndirizzoSpedizione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
                TestoDestinatario.AddContent(TestoLiberoSpedizione.ToString)
            Else
                TestoDestinatario.AddContent(TestoLibero.ToString)
            End If

            '** SECONDA TABELLA **
            TableHeaderContainer = CellaHeaderContainer.AddTable
            Dim Row As Siberix.Report.Table.IRow = TableHeaderContainer.AddRow
            '*** RIGA CLIENTE, CAUSALE, MODALITA PAGAMENTO **
            Dim Cella As Siberix.Report.Table.ICell = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Dim TestoCella As Siberix.Report.Text.IText = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBodyPiccolo
            TestoCella.AddContent(Language("jalvevio_cliente"))

            'CAUSALE
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBodyPiccolo
            TestoCella.AddContent(Language("jalvevio_causale"))
            ' MODALITA PAGAMENTO
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(60)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBodyPiccolo
            TestoCella.AddContent(Language("jalvevio_modalitapagamento"))

            'RIGA VALORI
            Row = TableHeaderContainer.AddRow
            'CLIENTE
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            'CELLA CLIENTE
            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBody
            ' The customer cell prints the code from IntestatarioOriginale, not the name; the name
            ' appears in the billing block above.
            TestoCella.AddContent(TestataFattura.IntestatarioOriginale)

            ' CAUSALE
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            'CELLA CAUSALE
            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBody
            ' With no Causale this cell gets no text at all. The payment, carrier, delivery and
            ' shipping cells instead get a single space when their code is blank.
            If TestataFattura.Causale.Trim <> "" Then
                TestoCella.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If

            ' MODALITA PAGAMENTO
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(60)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            'CELLA MOD.PAGAMENTO
            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBody
            If TestataFattura.ModalitaPagamento.Trim <> "" Then
                ' Codes in this block become readable text through GetCodeValue, given the table,
                ' the code, the key column CODICE and the column to return. an_modpag, an_modcons
                ' and an_modsped return DESCRIZIONE, and the carrier is read from an_enti by its
                ' RAGIONE column.
                TestoCella.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                TestoCella.AddContent(" ")
            End If

            '** TERZA TABELLA ****
            'VETTORE MODALITA CONSEGNA MODALITA SPEDIZIONE
            Row = TableHeaderContainer.AddRow
            'VETTORE
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBodyPiccolo
            TestoCella.AddContent(Language("jalvevio_vettore"))

            'MODALITA CONSEGNA
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBodyPiccolo
            TestoCella.AddContent(Language("jalvevio_modalitaconsegna"))

            'MODALITA SPEDIZIONE
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBodyPiccolo
            TestoCella.AddContent(Language("jalvevio_modalitaspedizione"))


            Row = TableHeaderContainer.AddRow
            'VALORE VETTORE

            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            'CELLA VETTORE
            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBody
            If TestataFattura.Vettore <> "" Then
                TestoCella.AddContent(Utility.GetCodeValue(DBData, "an_enti", TestataFattura.Vettore, "CODICE", "RAGIONE", True, Nothing, "", -1) & "")
            Else
                TestoCella.AddContent(" ")
            End If


            'VALORE MOD. CONSEGNA
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            'CELLA MOD. CONSEGNA
            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBody

            If TestataFattura.ModalitaConsegna.Trim <> "" Then
                TestoCella.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                TestoCella.AddContent(" ")
            End If


            'VALORE MOD. SPEDIZIONE
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            'CELLA MOD. SPEDIZIONE
            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBody

            If TestataFattura.ModalitaSpedizione.Trim <> "" Then
                TestoCella.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                TestoCella.AddContent(" ")
            End If


            '*** ULTIMA TABELLINA ***
            'COLLI PESO ASPETTO POSTALE COD FIS, PART IVA  
            Row = TableHeaderContainer.AddRow

            '**HEADER TABELLINA
            'PESO
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBodyPiccolo
            TestoCella.AddContent(Language("jalvevio_peso"))

            'COLLI
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBodyPiccolo
            TestoCella.AddContent(Language("jalvevio_colli"))

            'ASPETTO
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBodyPiccolo
            TestoCella.AddContent(Language("jalvevio_aspettoesteriore"))

            'PARTITA IVA
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBodyPiccolo
            TestoCella.AddContent(Language("jalvevio_partitaiva"))

            'CODICE FISCALE 
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBodyPiccolo
            TestoCella.AddContent(Language("jalvevio_codicefiscale"))

            '**** BODY TABELLINA ****
            Row = TableHeaderContainer.AddRow

            'PESO
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = StileBody
            ' Net weight is printed with two decimals and " KG" only when it is not zero; a zero
            ' weight leaves the cell with no text.
            If TestataFattura.PesoNetto <> 0 Then
                TestoCella.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
            End If
            'COLLI
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = StileBody

            ' Colli is parsed as a Decimal and always printed with two decimals, so 3 packages
            ' show as "3.00" in a culture that uses a point. A blank or non-numeric Colli makes
            ' Decimal.Parse throw, which stops the whole print.
            TestoCella.AddContent(Decimal.Parse(TestataFattura.Colli).ToString("N2"))

            'ASPETTO
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StileBody

            ' The two goods-aspect codes are looked up in an_aspbeni and shown one per line. The
            ' line break is added even when both codes are blank.
            If TestataFattura.AspettoEsterioreDeiBeni1.Trim <> "" Then
                TestoCella.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If
            TestoCella.AddContent(Environment.NewLine)
            If TestataFattura.AspettoEsterioreDeiBeni2.Trim <> "" Then
                TestoCella.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If

            'PARTITA IVA
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCella.Style = StileBody

            ' A VAT number that is "" or "0" is replaced by a single space, and the tax code below
            ' follows the same rule.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                TestoCella.AddContent(Intestatario.PartitaIVA)
            Else
                TestoCella.AddContent(" ")
            End If

            'CODICE FISCALE 
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 2
            Cella.Paddings.Horizontal = 3
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCella = Cella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCella.Style = StileBody

            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                TestoCella.AddContent(Intestatario.CodiceFiscale)
            Else
                TestoCella.AddContent(" ")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The line table TableRighe is nested in a new row of the header table passed in, so it runs
    ''' under the repeating header block. Its parts are added in order: the column header, the data
    ''' rows, the page-break divider, then one closing row. ListaImponibili is passed straight
    ''' through to the data step, which fills it.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc(ByRef DBData As Odbc.OdbcConnection, TablePrincipale As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ListaImponibili As Hashtable)

        Try
            'RIGHE DEL DOCUMENTO
            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow

            '** CELLA PIU GRANDE ***
            Dim Cella As Siberix.Report.Table.ICell = Row.AddCell

            Dim TableRighe As Siberix.Report.Table.ITable = Cella.AddTable
            ' A top border and a vertical spacing of 3 separate the line table from the header
            ' block above it.
            TableRighe.Spacings.Vertical = 3
            TableRighe.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            'HEADER TABELLA
            PDF_Body_RigheDoc_Header(TableRighe)
            'CORPO TABELLA
            PDF_Body_RigheDoc_Dati(DBData, TableRighe, TestataFattura, ListaImponibili)

            'DIVIDER
            PDF_Body_Divider(TableRighe, TestataFattura)

            ' Every row of TableRighe uses the same seven cells with relative widths 50, 5, 10,
            ' 10, 10, 10 and 5, which sum to 100: description, unit, quantity, price, discounts,
            ' amount and VAT. The header, note, reference, bill-of-materials, down-payment and
            ' exemption rows all repeat this pattern, so a column width changed in one place must
            ' be changed in all of them.
            Row = TableRighe.AddRow
            Cella = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            ' The description cell of the closing row holds a stretcher with Clearance 70. The
            ' other six cells add right and bottom borders, so the column frame ends with a bottom
            ' line under every column.
            Dim Gruoup As Siberix.Report.IGroup = Cella.AddGroup
            Dim Stretch As Siberix.Report.IStretcher = Gruoup.AddStretcher
            Stretch.Clearance = 70

            Cella = Row.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(5)

            Cella = Row.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(10)

            Cella = Row.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(10)

            Cella = Row.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(10)

            Cella = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cella = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(5)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The column titles live in TableRighe's Header with Repeat = True, so they show again on each
    ''' page the lines continue onto. The header is one cell holding a zero-spacing inner table,
    ''' whose single row carries the seven titles on a background brush of color (242, 242, 242).
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)

        Try
            'CREO L'HEADER DELLA TABELLA
            Dim StileHeader As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' One brush object is shared by all seven title cells, so changing it recolors the
            ' whole title row.
            Dim BackColorHeader As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(242, 242, 242))

            Dim HeaderDati As Siberix.Report.Table.IHeader = TablePrincipale.Header
            HeaderDati.Repeat = True

            Dim CellaHeaderContainer As Siberix.Report.Table.ICell = HeaderDati.AddCell
            '** TABELLINA HEADER *
            Dim HeaderTableResponsive As Siberix.Report.Table.ITable = CellaHeaderContainer.AddTable
            HeaderTableResponsive.Spacings.All = 0

            Dim RowHeader As Siberix.Report.Table.IRow = HeaderTableResponsive.AddRow
            'CELLA ARTICOLO
            Dim CellaHead As Siberix.Report.Table.ICell = RowHeader.AddCell
            CellaHead.Background.Brush = BackColorHeader
            CellaHead.Width = New Siberix.Report.RelativeWidth(50)
            CellaHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Paddings.Vertical = 3
            CellaHead.Paddings.Horizontal = 3
            CellaHead.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim Testo As Siberix.Report.Text.IText = CellaHead.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StileHeader
            Testo.AddContent(Language("jalvevio_articolo"))


            'INSERIAMO I TITOLI DELLE COLONNE
            '*** UNITA DI MISURA ***
            CellaHead = RowHeader.AddCell
            CellaHead.Background.Brush = BackColorHeader
            CellaHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Width = New Siberix.Report.RelativeWidth(5)
            CellaHead.Paddings.Vertical = 3
            CellaHead.Paddings.Horizontal = 3
            CellaHead.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Testo = CellaHead.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileHeader
            ' The unit title "um" is a fixed literal. Every other title here is read from Language
            ' by key without a ContainsKey check.
            Testo.AddContent("um")

            '*** QUANTORDINE ***
            CellaHead = RowHeader.AddCell
            CellaHead.Background.Brush = BackColorHeader
            CellaHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Width = New Siberix.Report.RelativeWidth(10)
            CellaHead.Paddings.Vertical = 3
            CellaHead.Paddings.Horizontal = 3
            CellaHead.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Testo = CellaHead.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileHeader
            Testo.AddContent(Language("jalvevio_quantordine"))

            '*** PREZZO
            CellaHead = RowHeader.AddCell
            CellaHead.Background.Brush = BackColorHeader
            CellaHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Width = New Siberix.Report.RelativeWidth(10)
            CellaHead.Paddings.Vertical = 3
            CellaHead.Paddings.Horizontal = 3
            CellaHead.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Testo = CellaHead.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileHeader
            Testo.AddContent(Language("jalvevio_prezzo"))

            '**** SCONTI
            CellaHead = RowHeader.AddCell
            CellaHead.Background.Brush = BackColorHeader
            CellaHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Width = New Siberix.Report.RelativeWidth(10)
            CellaHead.Paddings.Vertical = 3
            CellaHead.Paddings.Horizontal = 3
            CellaHead.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Testo = CellaHead.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileHeader
            Testo.AddContent(Language("jalvevio_sconti"))

            '*** TOTALE NETTO
            CellaHead = RowHeader.AddCell
            CellaHead.Background.Brush = BackColorHeader
            CellaHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Width = New Siberix.Report.RelativeWidth(10)
            CellaHead.Paddings.Vertical = 3
            CellaHead.Paddings.Horizontal = 3
            CellaHead.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Testo = CellaHead.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileHeader

            Testo.AddContent(Language("jalvevio_importonetto"))

            '*** IVA **
            CellaHead = RowHeader.AddCell
            CellaHead.Background.Brush = BackColorHeader
            CellaHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaHead.Width = New Siberix.Report.RelativeWidth(5)
            CellaHead.Paddings.Vertical = 3
            CellaHead.Paddings.Horizontal = 3
            CellaHead.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Testo = CellaHead.AddText

            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileHeader
            Testo.AddContent(Language("jalvevio_iva"))

            HeaderDati.Repeat = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Rows go into TableRighe in this order: header notes marked TESTATA; then, for each invoice
    ''' line, an optional reference row, the line itself, its bill of materials and its notes; then
    ''' footer notes marked FONDO, down-payment rows and the exemption note. ElencoImponibili is the
    ''' Hashtable from PDF_Body, and it grows for each line that has a VAT code.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoImponibili As Hashtable)
        Try

            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)

            'STILE DELLE CELLE
            Dim Stilebody As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Row As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            '*** PER SICUREZZA SPOSTIAMO QUI TUTTE LE NOTE CHE DOVREBBERO ANDARE IN TESTA ***
            'recuperiamo le note di testa prontie da essere usate
            Dim ListaNoteTestata As ArrayList = FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.ArrayListNote, PWKernel.FunzioniCommenti.NoteDaRecuperare.NoteFatturaProforma)

            ' Header notes and the later footer notes come from the one list loaded above. A note
            ' prints here only when its POSIZIONE field is exactly "TESTATA" and its FATTURA field
            ' is exactly "true" after trimming. The match is case-sensitive, so "True" does not
            ' count, and appending "" makes a Nothing field compare as empty.
            For Each NotaInTesta As PWKernel.FunzioniCommenti.Nota In ListaNoteTestata
                'Per prima cosa inseriamo le note che hanno l'attributo in posizione sopra
                If (NotaInTesta.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (NotaInTesta.CampiCodice("FATTURA") & "").Trim = "true" Then
                    Row = Table.AddRow
                    Cella = Row.AddCell
                    Cella.Width = New Siberix.Report.RelativeWidth(50)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Testo = Cella.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = Stilebody
                    Testo.AddContent(NotaInTesta.Nota)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(5)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(10)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(5)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                End If
            Next
            'FINE ***INSERIMENTO NOTE DI TESTATA***

            '***********************************************************************************************************************
            'Nel recupero delle righe per i documenti di PW, dobbiamo gestire gli eventuali riferimenti che sono inseriti sulla testata
            '***********************************************************************************************************************
            Dim RifSuTestata As String = Nothing
            ' RifSuTestata and DataRifSuTestata hold the references of the previous line;
            ' assigning Nothing to the Integer gives 0. Together they decide when a new reference
            ' row is needed.
            Dim DataRifSuTestata As Integer = Nothing

            ' The lines of the invoice are read through the company connection for the header's
            ' key and are walked in the order the list returns them.
            Dim ListaRighe As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.StringaNote, "")

            ' The flag is True when at least one line has nonempty Riferimenti or a
            ' DataRiferimenti that Utility.IsDate accepts. VB compares Nothing and "" as equal, so
            ' without the flag a first line with empty references would not differ from the
            ' initial Nothing. No reference row would then open the list, even when later lines
            ' carry references.
            Dim SPW_DocConRiferimentiSuTestata As Boolean = ListaRighe.Cast(Of PWKernel.FunzioniFattureProforma.RigaFatturaProforma).Any(Function(r As PWKernel.FunzioniFattureProforma.RigaFatturaProforma) r.Riferimenti.IsNotEmpty OrElse Utility.IsDate(r.DataRiferimenti))

            For Each RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma In ListaRighe
                '**** INSERIMENTO DEI RIFERIMENTI ****
                If (SPW_DocConRiferimentiSuTestata AndAlso RifSuTestata Is Nothing) OrElse RigaFattura.Riferimenti <> RifSuTestata OrElse RigaFattura.DataRiferimenti <> DataRifSuTestata Then
                    PDF_Body_RigheDoc_Dati_Riferimenti(Table, RigaFattura)
                End If

                ' The last seen values are stored after every line, whether or not a row was
                ' printed, so each line is compared with the line just before it.
                RifSuTestata = RigaFattura.Riferimenti
                DataRifSuTestata = RigaFattura.DataRiferimenti

                '*** CORPO DELLA TABELLA **
                Row = Table.AddRow

                '***** CELLA DESCRIZIONE ***
                Cella = Row.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(50)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = Stilebody
                ' The two service types print "code - description" and RinnovoOneroso prints only
                ' the description. Any other line type leaves the description cell empty, because
                ' there is no Case Else.
                Select Case RigaFattura.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.ServizioABrevePeriodo, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ServizioScadenzaAnnuale
                        '** RIGA CONTRATTO
                        Testo.AddContent(RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto)
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RinnovoOneroso
                        '** RIGA RINNOVO ONEROSO
                        Testo.AddContent(RigaFattura.DescrizioneProdotto)
                End Select

                '***** CELLA UNITA BASE *****
                Cella = Row.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(5)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                ' Unit and quantity print only for the two service types. For other types those
                ' cells stay empty but keep their right border, so the column frame continues.
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ServizioABrevePeriodo OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ServizioScadenzaAnnuale Then
                    '**** SU UN CONTRATTO STAMPO L'UNITA DI MISURA ****
                    Testo = Cella.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Testo.Style = Stilebody
                    Testo.AddContent(RigaFattura.UnitaMisura)
                End If

                '**** CELLA MOVIMENTATO ***
                Cella = Row.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ServizioABrevePeriodo OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ServizioScadenzaAnnuale Then
                    '**** STAMPO IL VALORE EFFETTIVO SE SONO SU UN CONTRATTO ***
                    Testo = Cella.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Testo.Style = Stilebody
                    ' The quantity is printed with NumeroDecimaliQuantita decimal digits.
                    Testo.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))
                End If

                '***** CELLA PREZZO ***
                Cella = Row.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' The price is hidden on RinnovoOneroso lines. Every other type prints it with
                ' NumeroDecimaliValori decimals.
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RinnovoOneroso Then
                    '*** NON STAMPO IL PREZZO SU RIGHE DETTAGLIATE DI TIPO RINNOVO ONEROSO **
                    Testo = Cella.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Testo.Style = Stilebody
                    Testo.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
                End If

                '*** CELLA SCONTI ***
                Cella = Row.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = Stilebody
                ' Nonzero discounts are joined in order with a comma and no space, each followed
                ' by "%". Example with NumeroDecimaliSconti = 2, Sconto1 = 10, Sconto2 = 0 and
                ' Sconto3 = 5: "10.00%,5.00%", with the culture's decimal mark. When all three are
                ' zero the string stays empty and the cell shows nothing.
                Dim Sconto As String = ""
                If RigaFattura.Sconto1 <> 0 Then
                    Sconto += RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
                End If
                If RigaFattura.Sconto2 <> 0 Then
                    Sconto += If(Sconto = "", "", ",") & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
                End If
                If RigaFattura.Sconto3 <> 0 Then
                    Sconto += If(Sconto = "", "", ",") & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
                End If
                ' The discount text is always added, even when empty, so the cell holds a text
                ' block in every case.
                Testo.AddContent(Sconto)

                '*** CELLA IMPORTO TOTALE **
                Cella = Row.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = Stilebody

                ' The amount is the discounted unit price from
                ' CalcolaPrezzoScontatoRigaFatturaProforma times the quantity, formatted with
                ' NumeroDecimaliValori. Example: a discounted price of 12.50 and a quantity of 4
                ' give 50.00. RinnovoOneroso lines show no amount here, yet they still add to the
                ' VAT totals below.
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RinnovoOneroso Then
                    '*** ANCHE QUI IL PREZZO NON LO STAMPO SU RIGHE DI RINNOVO **
                    Testo.AddContent((FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita).ToString("N" & NumeroDecimaliValori))
                End If

                '***** CELLA IVA ***
                Cella = Row.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(5)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = Stilebody
                Dim CodiceIvaDescrizione As String = ""
                ' The VAT cell prefers the ESENZIONE text from an_assogiva for the line's code. It
                ' falls back to the code itself when that text is blank, and a blank code prints
                ' as it is.
                If (RigaFattura.CodiceIva & "").Trim <> "" Then
                    CodiceIvaDescrizione = Utility.GetCodeValue(DBData, "an_assogiva", RigaFattura.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
                End If
                If (CodiceIvaDescrizione & "").ToString.Trim <> "" Then
                    Testo.AddContent(CodiceIvaDescrizione)
                Else
                    Testo.AddContent(RigaFattura.CodiceIva)
                End If


                ' The taxable amount is added under the line's VAT code. For the two service types
                ' it is the discounted price times the quantity; for any other type it is the
                ' discounted price alone, without the quantity. Example for code "22": a service
                ' line of 12.50 × 4 adds 50.00, then a RinnovoOneroso line with a discounted price
                ' of 30 adds 30.00, leaving 80.00.
                If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) Then
                    ' The Hashtable stores the value as Object, and it is converted back to
                    ' Decimal before the new amount is added and written back under the same key.
                    Dim ImportoImponibile As Decimal = ElencoImponibili(RigaFattura.CodiceIva)
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ServizioABrevePeriodo OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ServizioScadenzaAnnuale Then
                        ImportoImponibile += (FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita)
                    Else
                        ImportoImponibile += FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave)
                    End If
                    ElencoImponibili(RigaFattura.CodiceIva) = ImportoImponibile
                Else
                    ' A line with an empty VAT code is never added to the table, so it appears in
                    ' no VAT row of the totals.
                    If RigaFattura.CodiceIva <> "" Then
                        Dim ImportoImponibile As Decimal = 0
                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ServizioABrevePeriodo OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ServizioScadenzaAnnuale Then
                            ImportoImponibile = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita
                        Else
                            ImportoImponibile = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave)
                        End If
                        ' Add is used only when the key is absent, so a second line with the same
                        ' code always takes the accumulate branch above.
                        ElencoImponibili.Add(RigaFattura.CodiceIva, ImportoImponibile)
                    End If
                End If

                '*** INSERIMENTO DELLE RIGHE PRODOTTI DI UNA DISTINTA BASE ** IN CASO DI CONTRATTI **
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ServizioABrevePeriodo Then
                    ' Only ServizioABrevePeriodo lines get their bill of materials printed.
                    ' ServizioScadenzaAnnuale lines do not, even though they share the unit and
                    ' quantity rules above.
                    PDF_Body_RigheDoc_Dati_EsplodiDistinta(DBData, Table, RigaFattura)
                End If


                ' The line's own notes come after its bill of materials, so each line is followed
                ' first by its components and then by its notes.
                PDF_Body_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)

            Next 'FINE CICLO DI STAMPA RIGHE DOC VENDITA

            '*** SUBITO DOPO TUTTE LE RIGHE PRODOTTO DEVO STAMPARE EVENTUALI CAUZIONI O ANTICIPI METTENDOLE ALLA FINE DELLA LISTA
            '*** AD ECCEZIONE DELLE NOTE RIPORTATE A TUTTO IL VALORE
            Dim PrelevaUnaSolta As Boolean = True
            ' PrelevaUnaSolta makes the blank spacer row appear once, just before the first FONDO
            ' note. With no FONDO notes there is neither a spacer nor a note row.
            For Each NotaInFondo As PWKernel.FunzioniCommenti.Nota In ListaNoteTestata
                ' Uses the same trimmed, case-sensitive match as the header notes, but requires
                ' POSIZIONE "FONDO".
                If (NotaInFondo.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (NotaInFondo.CampiCodice("FATTURA") & "").Trim = "true" Then
                    If PrelevaUnaSolta Then
                        Row = Table.AddRow
                        Cella = Row.AddCell
                        Cella.Width = New Siberix.Report.RelativeWidth(50)
                        Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Testo = Cella.AddText
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = Stilebody
                        Testo.AddContent(" ")

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cella.Width = New Siberix.Report.RelativeWidth(5)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cella.Width = New Siberix.Report.RelativeWidth(10)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cella.Width = New Siberix.Report.RelativeWidth(10)

                        Cella = Row.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cella.Width = New Siberix.Report.RelativeWidth(10)

                        Cella = Row.AddCell
                        Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New Siberix.Report.RelativeWidth(10)

                        Cella = Row.AddCell
                        Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New Siberix.Report.RelativeWidth(5)

                        PrelevaUnaSolta = False
                    End If

                    Row = Table.AddRow
                    Cella = Row.AddCell
                    Cella.Width = New Siberix.Report.RelativeWidth(50)
                    Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Testo = Cella.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = Stilebody
                    Testo.AddContent(NotaInFondo.Nota)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(5)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next

            '******** STAMPA ACCONTO *****
            Dim Sql As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            ' Each down-payment record of the invoice in dt_fatven_acco becomes one row with text
            ' only in the description column. The query runs on the company connection passed in,
            ' and Fill loads all matching rows at once.
            Dim Cmd As New Odbc.OdbcCommand(Sql, DBData)
            Dim Da As New Odbc.OdbcDataAdapter(Cmd)
            Dim RecordSet As New DataTable

            Da.Fill(RecordSet)

            For Each Rec As DataRow In RecordSet.Rows

                Row = Table.AddRow

                Cella = Row.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(50)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = Stilebody
                ' DATA must be eight-digit yyyyMMdd text, or ParseExact throws. VALORE is printed
                ' with "N", which takes its decimal count from the current culture rather than
                ' from NumeroDecimaliValori. The sentence is fixed Italian, not a Language entry.
                Testo.AddContent("Già pagato con acconto in data " & Date.ParseExact(Rec("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(Rec("VALORE")).ToString("N"))

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(5)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Width = New Siberix.Report.RelativeWidth(5)
            Next
            '****************************************

            'Qui ci mettiamo le note delle esenzioni IVA
            Row = Table.AddRow

            'DICHIARAZIONI DI ESENZIONE AGGIUNTE
            Dim DichiarazioneEsenzioneDocSu As PWKernel.FunzioniElementi.DichiarazioneEsenzione = Nothing
            ' This local has the same name as a field and hides it for the rest of the method. It
            ' is a new instance built from the same Login.
            Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)
            ' A positive EsenzioneIVA is the key of an exemption declaration, loaded through the
            ' company connection; the -1 branch does nothing. The declaration's Nota is printed in
            ' the description column only when its Codice is above 0.
            If TestataFattura.EsenzioneIVA > 0 Then
                DichiarazioneEsenzioneDocSu = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIVA)
            ElseIf TestataFattura.EsenzioneIVA = -1 Then
                '*** NON DOVREBBE MAI ENTRARE IN QUESTO CASO DALLA MODIFICA CHE IMPEDISCE DI SALVARE A VIDEO LA FATTURA IN CASO DI ESENZIONE 
            End If
            If DichiarazioneEsenzioneDocSu.Codice > 0 Then
                Row = Table.AddRow
                Cella = Row.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(50)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = Stilebody
                ' The exemption note goes in as plain content, so any markup in it is printed as
                ' is, unlike the line notes.
                Testo.AddContent(DichiarazioneEsenzioneDocSu.Nota)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(5)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Width = New Siberix.Report.RelativeWidth(5)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' The reference row is one bold 8-point line with a left padding of 8, indented against the
    ''' data rows. Its text is a translated label, ": ", and the references. When DataRiferimenti
    ''' passes Utility.IsDate, the text is trimmed and the date is appended after a space. The other
    ''' six cells are empty but keep the column borders.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)

        Try
            Dim Row As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            'STILE DELLE CELLE
            Dim StileBody As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Row = Table.AddRow

            Cella = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Right = 3
            Cella.Paddings.Left = 8
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StileBody
            ' Translate, IsNotEmpty and ToDateString are not members of the types they are called
            ' on, so they resolve as extension methods; the Imports at the top brings the
            ' TelnoVan.Extensions namespace into scope for these calls.
            Dim ContenutoRiferimenti As String = Language.Translate("riferimenti", "") & ": " & RigaFattura.Riferimenti
            If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                ContenutoRiferimenti = ContenutoRiferimenti.Trim & " " & RigaFattura.DataRiferimenti.ToDateString
            End If
            ' With references "ORD 12" and no valid date, the row reads the translated label, ": "
            ' and "ORD 12". A valid date adds one space and the formatted date after the trimmed
            ' text.
            Testo.AddContent(ContenutoRiferimenti)

            '***** CELLA UNITA BASE *****
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(5)

            '**** CELLA MOVIMENTATO ***
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(10)

            '***** CELLA PREZZO ***
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(10)

            '*** CELLA SCONTI ***
            Cella = Row.AddCell
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(10)

            '*** CELLA IMPORTO TOTALE **
            Cella = Row.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Paddings.Vertical = 3
            Cella.Width = New Siberix.Report.RelativeWidth(10)

            '***** CELLA IVA ***
            Cella = Row.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Paddings.Vertical = 3
            Cella.Width = New Siberix.Report.RelativeWidth(5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Only notes whose RIPORTASUFATTURA field is exactly "true" after trimming are printed, one
    ''' row each, in 7-point italic and indented like reference rows. AddRichContent is used instead
    ''' of AddContent, so the note text goes through the library's rich-text handling.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)

        Try

            'STILE DELLE CELLE
            Dim Row As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText
            Dim StileBody As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            For Each NotaDettagliataRow As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                If (NotaDettagliataRow.CampiCodice("RIPORTASUFATTURA") & "").Trim = "true" Then
                    Row = Table.AddRow

                    Cella = Row.AddCell
                    Cella.Width = New Siberix.Report.RelativeWidth(50)
                    Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Right = 3
                    Cella.Paddings.Left = 8
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Testo = Cella.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StileBody
                    Testo.AddRichContent(NotaDettagliataRow.Nota)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(5)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' RecuperaFigli reads the children of the line's product for the line's date and customer.
    ''' When at least one exists, a row with the translated "compostoda" label comes first. Each
    ''' child then gets a row with its code and description, its unit and a quantity, while the
    ''' price, discount, amount and VAT cells stay empty. Components therefore never change the VAT
    ''' totals.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)

        Try
            'STILE DELLE CELLE
            Dim StileBody As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim Row As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            ' A new FunzioniProdotti instance is built for each exploded line and supplies the
            ' description and unit of every child.
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim FunzionidistintaBase As New PWKernel.FunzioniDistintaBase(Login)
            'INSERIAMO I FIGLI NELLA PROFORMA DOPO IL PADRE. non inseriamoo nulla nelal prima riga dell'ordine.
            Dim DistinteProdotti As ArrayList = FunzionidistintaBase.RecuperaFigli(DBData, RigaFattura.Prodotto, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, 1, False)
            ' The label row is added only when the list is not empty, so a product without
            ' children adds no rows at all.
            If DistinteProdotti.Count > 0 Then
                Row = Table.AddRow


                Cella = Row.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(50)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Right = 3
                Cella.Paddings.Left = 8
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StileBody
                Testo.AddContent(Language.Translate("compostoda", ""))

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(5)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Width = New Siberix.Report.RelativeWidth(5)
            End If
            For Each DistintaProdotto As PWKernel.FunzioniDistintaBase.DistintaBase In DistinteProdotti

                Dim DescrizioneArticolo As String = ""
                ' PrelevaProdotto is called once per child with the child's code, and its
                ' Descrizione and UnitaMisura fill that child's row.
                Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, DistintaProdotto.Codice, True, True)
                DescrizioneArticolo = Prodotto.Descrizione

                Row = Table.AddRow

                Cella = Row.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(50)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Right = 3
                Cella.Paddings.Left = 8
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StileBody
                ' The description column shows the child's code, " - " and the description read
                ' above.
                Testo.AddContent(DistintaProdotto.Codice.ToString & " - " & DescrizioneArticolo)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(5)
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StileBody
                ' Unlike the unit in the data rows, which is centered, the child unit is
                ' right-aligned.
                Testo.AddContent(Prodotto.UnitaMisura)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StileBody
                ' The child quantity is the child's Coefficiente times the invoice line's
                ' quantity, formatted with NumeroDecimaliQuantita. Example: Coefficiente 2 on a
                ' line with quantity 3 gives 6, printed "6.00" with two decimals.
                Testo.AddContent(Decimal.Parse(DistintaProdotto.Coefficiente * RigaFattura.Quantita).ToString("N" & NumeroDecimaliQuantita))

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Width = New Siberix.Report.RelativeWidth(10)

                Cella = Row.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Width = New Siberix.Report.RelativeWidth(5)
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The table divider is 20 units high with Inner = True and carries one centered line under a
    ''' top border. As its text says, it marks that the lines continue on the next page. The text is
    ''' a fixed Italian literal, not a Language entry.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma)

        Try
            'STILE DELLE CELLE
            Dim StileBody As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Row As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            Dim Divisore As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            ' The fixed height keeps the divider the same size whatever the text style, so the
            ' space it takes from each page is constant.
            Divisore.Height = New Siberix.Report.FixedHeight(20)
            Divisore.Inner = True
            Cella = Divisore.AddCell

            '*** RIPORTA SU SEGUENTE *****
            'CONTINUA ALLA PROSSIMA PAGINA
            '** TABELLA RIPORTA A SEGUENTE
            Dim TableRipporta As Siberix.Report.Table.ITable = Cella.AddTable
            TableRipporta.Spacings.All = 0
            TableRipporta.Paddings.All = 0
            Row = TableRipporta.AddRow

            'PRIMA CELLA RIPORTA SEGUENTE 
            Cella = Row.AddCell

            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Testo = Cella.AddText
            Testo.Style = StileBody
            ' The whole TextAlignment is replaced here, not only its horizontal part as in the
            ' other cells, so the text is centered through this single assignment.
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            Testo.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' The totals form one row of fixed height 40 with four cells of relative widths 45, 30, 10 and
    ''' 15: the VAT breakdown, the payment deadlines, the total label and the grand total.
    ''' ImportoImposta is summed while the first cell is built and is then used for the computed
    ''' deadlines and for the grand total. The breakdown must therefore be built before those cells.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ElencoImponibili As Hashtable, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try
            'STILI
            Dim StileTotale As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileBody As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' The small style here is 4-point Arial, smaller than the 5-point small style of the
            ' header block, and the micro style used for the amounts is 6-point.
            Dim StileBodyPiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            Dim StileBodyMicro As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            Dim Row As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            'RIGA TABELLA TOTALI VALUTA TOTALE_DOC
            Row = Table.AddRow
            Row.Height = New Siberix.Report.FixedHeight(40)

            '*** PRIMA CELLA TUTTI GLI IMPONIBILI E LE IMPOSTE **
            Cella = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(45)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            ' The breakdown table starts with a heading row of VAT, taxable amount and tax, using
            ' widths 50-25-25. The rows added in the loop use 60-20-20.
            Dim TableImponibili As Siberix.Report.Table.ITable = Cella.AddTable

            Dim RowImp As Siberix.Report.Table.IRow = TableImponibili.AddRow

            Dim CellaImp As Siberix.Report.Table.ICell = RowImp.AddCell
            CellaImp.Paddings.Vertical = 1
            CellaImp.Paddings.Horizontal = 1
            CellaImp.Width = New Siberix.Report.RelativeWidth(50)

            Testo = CellaImp.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StileBodyPiccolo
            ' The VAT heading reuses the "jalvevio_iva" key, upper-cased. The footer reads its
            ' labels through Translate rather than by direct indexing.
            Testo.AddContent(Language.Translate("jalvevio_iva", "").ToUpper)

            CellaImp = RowImp.AddCell
            CellaImp.Paddings.Vertical = 1
            CellaImp.Paddings.Horizontal = 1
            CellaImp.Width = New Siberix.Report.RelativeWidth(25)

            Testo = CellaImp.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileBodyPiccolo
            Testo.AddContent(Language.Translate("jalvevio_imponibile", ""))

            CellaImp = RowImp.AddCell
            CellaImp.Paddings.Vertical = 1
            CellaImp.Paddings.Horizontal = 1
            CellaImp.Width = New Siberix.Report.RelativeWidth(25)

            Testo = CellaImp.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileBodyPiccolo
            Testo.AddContent(Language.Translate("jalvevio_imposta", ""))

            Dim ImportoImposta As Decimal = 0
            Dim FunzioniModalitaPagamento As PWKernel.FunzioniModalitaPagamento
            Dim Rateo As Integer

            ' Each Hashtable entry becomes one row of code and description, taxable amount, and
            ' tax. An empty Hashtable gives only the heading row and leaves ImportoImposta at 0.
            If Not ElencoImponibili Is Nothing Then
                For Each Imponibile As DictionaryEntry In ElencoImponibili

                    '*** RIGA I-SIMO *** Imponibile Imposta IVA
                    RowImp = TableImponibili.AddRow()

                    '*** IVA *****
                    CellaImp = RowImp.AddCell
                    CellaImp.Paddings.Vertical = 1
                    CellaImp.Paddings.Horizontal = 1
                    CellaImp.Width = New Siberix.Report.RelativeWidth(60)

                    Testo = CellaImp.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StileBodyMicro
                    ' When an_assogiva has a DESCRIZIONEAGGIUNTIVA for the code, the cell shows
                    ' "code - additional text", a "<br>" break and the DESCRIZIONE, through
                    ' AddRichContent so the break is handled as markup. Otherwise it shows plain
                    ' "code - description".
                    Dim DescrizioneAggiuntivaIVA As String = Utility.GetCodeValue(DBData, "an_assogiva", Imponibile.Key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
                    If DescrizioneAggiuntivaIVA.Trim <> "" Then
                        Testo.AddRichContent(Imponibile.Key.ToString & " - " & DescrizioneAggiuntivaIVA & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", Imponibile.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    Else
                        If Imponibile.Key.ToString <> "" Then
                            Testo.AddContent(Imponibile.Key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Imponibile.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                        Else
                            Testo.AddContent(" ")
                        End If
                    End If
                    '*** IMPONIBILE ***
                    CellaImp = RowImp.AddCell
                    ' The stored Object value is converted back to Decimal. It is the sum built in
                    ' PDF_Body_RigheDoc_Dati, printed with "N".
                    Dim ImportoParziale As Decimal = Imponibile.Value
                    CellaImp.Paddings.Vertical = 1
                    CellaImp.Paddings.Horizontal = 1
                    CellaImp.Width = New Siberix.Report.RelativeWidth(20)

                    Testo = CellaImp.AddText()
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Testo.Style = StileBodyMicro
                    Testo.AddContent(ImportoParziale.ToString("N"))

                    '*** IMPOSTA ***
                    Dim AliquotaIva As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Imponibile.Key, "CODICE", "ALIQUOTA", True, Nothing, "", -1)
                    ' Tax per code is the taxable amount divided by 100 and multiplied by the
                    ' ALIQUOTA rate, rounded to 2 decimals with midpoints away from zero.
                    ' Examples: 80.00 at 22 gives 17.60, and 12.25 at 10 gives 1.225, which rounds
                    ' to 1.23 where banker's rounding would give 1.22.
                    Dim ImportoIva As Decimal = Math.Round(ImportoParziale / 100 * AliquotaIva, 2, MidpointRounding.AwayFromZero)

                    ' ImportoImposta is the sum of the rounded tax of each code, not the tax on
                    ' the summed amounts. Example: two codes at rate 10, each with 12.25, give
                    ' 1.23 + 1.23 = 2.46, while 24.50 at 10 would give 2.45.
                    ImportoImposta += ImportoIva

                    CellaImp = RowImp.AddCell
                    CellaImp.Paddings.Vertical = 1
                    CellaImp.Paddings.Horizontal = 1
                    CellaImp.Width = New Siberix.Report.RelativeWidth(20)

                    Testo = CellaImp.AddText()
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Testo.Style = StileBodyMicro
                    Testo.AddContent(ImportoIva.ToString("N"))
                Next
            End If

            '*** SECONDA CELLA PRIMA RIGA - LISTA DELLE SCADENZE**
            Cella = Row.AddCell
            ' The deadlines cell holds its own table: a title row from the translated
            ' "jalvevio_scadenze" label, then up to three rows of two deadlines each.
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            'TAABELLINA INTERNA DELLA SECONDA CELLA PRIMA RIGA
            Dim InternalTableScadenze As Siberix.Report.Table.ITable = Cella.AddTable()

            'TITOLO LISTA SCADENZE
            Dim RowScadenza As Siberix.Report.Table.IRow = InternalTableScadenze.AddRow
            Dim CellaScadenze As Siberix.Report.Table.ICell = RowScadenza.AddCell
            CellaScadenze.Paddings.Vertical = 1
            CellaScadenze.Paddings.Horizontal = 1
            CellaScadenze.Width = New Siberix.Report.RelativeWidth(100)

            Testo = CellaScadenze.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StileBodyPiccolo
            Testo.AddContent(Language.Translate("jalvevio_scadenze", ""))

            ' The payment helper is called only in the branch where the invoice has no stored
            ' deadlines.
            FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)
            Rateo = 1

            If TestataFattura.Chiave > 0 Then
                'PER PRIMA COSA CONTROLLIAMO SE CI SONO GLI ACCONTI

                Dim Sql As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
                Dim Cmd As New Odbc.OdbcCommand(Sql, DBData)
                Dim Valore As Object = Cmd.ExecuteScalar
                Dim ImportoAcconti As Decimal = 0
                ' The down payments are summed with SQL SUM. With no records SUM returns NULL,
                ' which arrives as DBNull, and the sum stays 0. It is subtracted only from the
                ' amount passed to the computed deadlines, not from the printed total.
                If Not (Valore Is DBNull.Value) Then
                    ImportoAcconti = Valore
                End If

                ' Stored deadlines take priority. Up to six are shown in a two-column grid filled
                ' down first: row 1 holds rates 1 and 4, row 2 rates 2 and 5, row 3 rates 3 and 6,
                ' and a missing partner prints a single space. Example with five rates: 1|4, 2|5,
                ' 3|blank. Rates after the sixth are not shown.
                Dim ListaScadenze As ArrayList = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFattura.Chiave)
                If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
                    If ListaScadenze.Count >= 1 Then
                        '***** PRIMA CELLA PRIMA RIGA 
                        '** RIGA NUMERO RATA 1 *****
                        RowScadenza = InternalTableScadenze.AddRow

                        CellaScadenze = RowScadenza.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                        Testo = CellaScadenze.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = StileBodyMicro
                        Dim Rata As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = ListaScadenze(0)
                        ' Each stored rate shows its yyyyMMdd DataScadenza as day/month/year,
                        ' three spaces, then its Importo with "N".
                        Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Rata.Importo.ToString("N"))

                        If ListaScadenze.Count >= 4 Then
                            '***** SECONDA CELLA PRIMA RIGA 
                            '** RIGA NUMERO RATA 4 *****

                            CellaScadenze = RowScadenza.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                            Testo = CellaScadenze.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = StileBodyMicro
                            Rata = ListaScadenze(3)
                            Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Rata.Importo.ToString("N"))
                        Else
                            CellaScadenze = RowScadenza.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            Testo = CellaScadenze.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = StileBodyMicro
                            Testo.AddContent(" ")
                        End If

                    End If

                    If ListaScadenze.Count >= 2 Then
                        '**** SECONDA RIGA PRIMA CELLA RATA 2 ****

                        RowScadenza = InternalTableScadenze.AddRow

                        CellaScadenze = RowScadenza.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                        Testo = CellaScadenze.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = StileBodyMicro
                        Dim Rata As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = ListaScadenze(1)
                        Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Rata.Importo.ToString("N"))

                        If ListaScadenze.Count >= 5 Then
                            '*** SECONDA CELLA SECONDA RIGA RATA 5 ****

                            CellaScadenze = RowScadenza.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                            Testo = CellaScadenze.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = StileBodyMicro
                            Rata = ListaScadenze(4)
                            Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Rata.Importo.ToString("N"))
                        Else
                            CellaScadenze = RowScadenza.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                            Testo = CellaScadenze.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = StileBodyMicro
                            Testo.AddContent(" ")
                        End If
                    End If

                    If ListaScadenze.Count >= 3 Then
                        '**** TERZA RIGA PRIMA CELLA RATA 3 ****

                        RowScadenza = InternalTableScadenze.AddRow

                        CellaScadenze = RowScadenza.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                        Testo = CellaScadenze.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = StileBodyMicro
                        Dim Rata As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = ListaScadenze(2)
                        Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Rata.Importo.ToString("N"))

                        If ListaScadenze.Count >= 6 Then
                            '*** SECONDA CELLA TERZA RIGA RATA 6 ****

                            CellaScadenze = RowScadenza.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                            Testo = CellaScadenze.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = StileBodyMicro
                            Rata = ListaScadenze(5)
                            Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Rata.Importo.ToString("N"))
                        Else
                            CellaScadenze = RowScadenza.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                            Testo = CellaScadenze.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = StileBodyMicro
                            Testo.AddContent(" ")

                        End If
                    End If

                Else
                    ' With no stored deadlines they are computed from the payment method. The base
                    ' is the header Totale minus the down-payment sum, and the tax total from the
                    ' first cell is passed separately. Example: Totale 1000.00 with 200.00 paid in
                    ' advance and tax 176.00 passes 800.00 and 176.00. The same six-slot grid is
                    ' then filled.
                    Dim ListaScadenzeByModPag As ArrayList = FunzioniModalitaPagamento.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - ImportoAcconti, ImportoImposta, Intestatario.AttributiFinanziari, 0, 0)
                    If Not ListaScadenzeByModPag Is Nothing AndAlso ListaScadenzeByModPag.Count > 0 Then
                        If ListaScadenzeByModPag.Count >= 1 Then
                            '***** PRIMA CELLA PRIMA RIGA 
                            '** RIGA NUMERO RATA 1 *****
                            RowScadenza = InternalTableScadenze.AddRow

                            CellaScadenze = RowScadenza.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                            Testo = CellaScadenze.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = StileBodyMicro
                            Dim Rata As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaScadenzeByModPag(0)
                            ' A computed rate shows ValoreRata plus ValoreIva, while a stored rate
                            ' above shows its single Importo.
                            Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Rata.ValoreRata + Rata.ValoreIva).ToString("N"))

                            If ListaScadenzeByModPag.Count >= 4 Then
                                '***** SECONDA CELLA PRIMA RIGA 
                                '** RIGA NUMERO RATA 4 *****

                                CellaScadenze = RowScadenza.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                                Testo = CellaScadenze.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = StileBodyMicro
                                Rata = ListaScadenzeByModPag(3)
                                Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Rata.ValoreRata + Rata.ValoreIva).ToString("N"))
                            Else
                                CellaScadenze = RowScadenza.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                                Testo = CellaScadenze.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = StileBodyMicro
                                Testo.AddContent(" ")
                            End If
                        End If

                        If ListaScadenzeByModPag.Count >= 2 Then
                            '**** SECONDA RIGA PRIMA CELLA RATA 2 ****

                            RowScadenza = InternalTableScadenze.AddRow

                            CellaScadenze = RowScadenza.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                            Testo = CellaScadenze.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = StileBodyMicro
                            Dim Rata As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaScadenzeByModPag(1)
                            Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Rata.ValoreRata + Rata.ValoreIva).ToString("N"))

                            If ListaScadenzeByModPag.Count >= 5 Then
                                '*** SECONDA CELLA SECONDA RIGA RATA 5 ****

                                CellaScadenze = RowScadenza.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                                Testo = CellaScadenze.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = StileBodyMicro
                                Rata = ListaScadenzeByModPag(4)
                                Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Rata.ValoreRata + Rata.ValoreIva).ToString("N"))
                            Else
                                CellaScadenze = RowScadenza.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                                Testo = CellaScadenze.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = StileBodyMicro
                                Testo.AddContent(" ")
                            End If
                        End If

                        If ListaScadenzeByModPag.Count >= 3 Then
                            '**** TERZA RIGA PRIMA CELLA RATA 3 ****

                            RowScadenza = InternalTableScadenze.AddRow

                            CellaScadenze = RowScadenza.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                            Testo = CellaScadenze.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = StileBodyMicro
                            Dim Rata As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaScadenzeByModPag(2)
                            Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Rata.ValoreRata + Rata.ValoreIva).ToString("N"))

                            If ListaScadenzeByModPag.Count >= 6 Then
                                '*** SECONDA CELLA TERZA RIGA RATA 6 ****

                                CellaScadenze = RowScadenza.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                                Testo = CellaScadenze.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = StileBodyMicro
                                Rata = ListaScadenzeByModPag(5)
                                Testo.AddContent(Date.ParseExact(Rata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Rata.ValoreRata + Rata.ValoreIva).ToString("N"))
                            Else
                                CellaScadenze = RowScadenza.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)

                                Testo = CellaScadenze.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = StileBodyMicro
                                Testo.AddContent(" ")
                            End If
                        End If
                    End If
                End If
            End If

            ' The label cell shows the "jalvevio_totale" entry, or the key itself when the
            ' dictionary lacks it, followed by ": ". The value cell shows Valuta, a space, and
            ' Totale plus ImportoImposta with two decimals; down payments are not subtracted.
            ' Example: Totale 80.00 with tax 17.60 and Valuta "EUR" gives "EUR 97.60".
            If TestataFattura.Chiave > 0 Then

                '**** TERZA CELLA CARATTERI VALUTA TOTALE ****
                Cella = Row.AddCell

                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StileTotale
                If Language.ContainsKey("jalvevio_totale") Then
                    Testo.AddContent(Language("jalvevio_totale"))
                Else
                    Testo.AddContent("jalvevio_totale")
                End If

                ' The colon is a separate content added after the label, so it appears even when
                ' the label falls back to the raw key.
                Testo.AddContent(": ")

                '*** TOTALE FATTURA ***
                Cella = Row.AddCell

                Cella.Width = New Siberix.Report.RelativeWidth(15)
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top


                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.Style = StileBody
                Testo.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + ImportoImposta).ToString("N2"))
            Else
                '*** SOLO IN CASO DI PROFORMA ***
                Cella = Row.AddCell

                ' In this branch both cells are still added, each with a single space, so the row
                ' keeps its four cells, widths and borders.
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StileTotale
                Testo.AddContent(" ")
                '*** TOTALE  ***

                Cella = Row.AddCell

                Cella.Width = New Siberix.Report.RelativeWidth(15)
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.Style = StileBody
                Testo.AddContent(" ")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub


#End Region

End Class
