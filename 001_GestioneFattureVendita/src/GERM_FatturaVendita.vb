' Builds a PDF of one sales invoice with the Siberix report library and returns the encrypted path
' of the published file, or an empty string on any failure. GeneraStampa opens the company-data
' and system ODBC connections, loads the invoice header and the customer, and hands them to PDF,
' which loads the "it" or "en" label dictionary, adds the page header and footer and then the
' body. The body is built top-down: document header with customer and bank data, the line table
' (printed line by line with DDT reference rows, or with equal lines merged), notes, advance
' payments, and a totals row with due dates, VAT summary and grand total. Every layout method
' catches its own exceptions, logs them and sets the shared LayoutIncompleto flag instead of
' rethrowing, so GeneraStampa checks that flag after layout and publishes nothing when it is set.
' The Language dictionary and the three decimal-place settings are instance state read by all
' layout methods, so PDF must load Language before any of them runs.
Imports PWKernel
''' <summary>
''' One instance can print more than one invoice: GeneraStampa clears LayoutIncompleto on each call
''' and PDF reloads Language, while the helpers, the decimal settings and the dictionary location
''' stay as set by the constructor. Because Language and LayoutIncompleto are plain instance fields,
''' two calls running at the same time on the same instance would overwrite each other's dictionary
''' and failure flag.
''' </summary>
Public Class GERM_FatturaVendita

    ''' <summary>
    ''' Login data of the current session, given once to the constructor. Its DBAziendaString and
    ''' DBString open the two connections in GeneraStampa, its Utente tags the exceptions logged by
    ''' most catch blocks, and its Lingua selects the component descriptions when a DistintaBase
    ''' line is expanded.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper built from the same Login. This class uses it for the output folder, cleaning
    ''' of the file name, loading dictionaries, code-to-description lookups through GetCodeValue,
    ''' date checks, logging and the final encryption of the returned path.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label dictionary for the current layout, filled by PDF from the customer's nation code and
    ''' read by every layout method. Most lookups index it directly, so a key missing from the
    ''' loaded dictionary throws KeyNotFoundException, which the enclosing catch logs as an
    ''' incomplete layout; only lookups guarded by ContainsKey fall back to literal key text.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Location handed unchanged to Utility.GetDictionary as its second argument whenever PDF loads
    ''' the labels.
    ''' </summary>
    Private IndirizzoDictionary As String
    ''' <summary>
    ''' Failure flag shared by all layout methods. Each layout catch block sets it to True instead
    ''' of rethrowing, and GeneraStampa reads it after PDF returns to decide whether to publish;
    ''' none of the layout methods ever sets it back to False, so only GeneraStampa clears it.
    ''' </summary>
    Private LayoutIncompleto As Boolean

    ''' <summary>
    ''' Data-access helpers, one per area, each constructed with the same Login. Callers below treat
    ''' a non-positive Chiave or a blank Codice in a returned structure as a failed lookup and throw
    ''' themselves, so the helpers' own return values are the only signal of a missing record.
    ''' </summary>
    Private FunzioniFattureVendita As FunzioniFattureVendita
    Private FunzioniElementi As FunzioniElementi
    Private FunzioniProdotti As FunzioniProdotti
    Private FunzioniDDTVendita As FunzioniDDTVendita
    Private FunzioniModalitaPagamento As FunzioniModalitaPagamento
    Private FunzioniPegasoWeb As FunzioniPegasoWeb
    Private FunzioniScadenziari As FunzioniScadenziari
    Private FunzioniAnagrafiche As FunzioniAnagrafiche

    ''' <summary>
    ''' Font family used by every Style built in the layout methods; only the size and weight change
    ''' from style to style, from 4 to 12 points.
    ''' </summary>
    Private Carattere As String = "Verdana"

    ''' <summary>
    ''' Decimal places for amounts, quantities and discount percentages. They are spliced into .NET
    ''' numeric format strings such as "N2", so with 3 value decimals an amount of 1234.5 prints as
    ''' 1,234.500 in a culture with comma grouping and dot decimals; the current culture decides the
    ''' separators.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer

    ''' <summary>
    ''' Stores the login and the dictionary location, builds the helpers and reads the three
    ''' optional decimal settings from ListaParametri. ListaParametri must not be Nothing, since
    ''' ContainsKey is called on it directly and nothing here catches the resulting exception.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal ListaParametri As Dictionary(Of String, String))

        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue

        FunzioniFattureVendita = New FunzioniFattureVendita(Login)
        FunzioniElementi = New FunzioniElementi(Login)
        FunzioniProdotti = New FunzioniProdotti(Login)
        FunzioniDDTVendita = New FunzioniDDTVendita(Login)
        FunzioniModalitaPagamento = New FunzioniModalitaPagamento(Login)
        FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)
        FunzioniScadenziari = New FunzioniScadenziari(Login)
        FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)

        ' Two decimals apply for each setting whose parameter is absent or blank.
        NumeroDecimaliQuantita = 2
        NumeroDecimaliSconti = 2
        NumeroDecimaliValori = 2
        ' A key is used only when present and non-blank after Trim, so "" or "  " keep the default
        ' of 2 while "3" gives 3. Integer.Parse is not guarded: a value such as "abc" or "2.5"
        ' throws FormatException out of the constructor, because there is no Try block here, and
        ' the instance is never created.
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso Trim(ListaParametri("NUMERODECIMALIVALORI")) <> "" Then NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso Trim(ListaParametri("NUMERODECIMALIQUANTITA")) <> "" Then NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso Trim(ListaParametri("NUMERODECIMALISCONTI")) <> "" Then NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))

    End Sub

    ''' <summary>
    ''' Produces the PDF for the invoice whose key is ChiaveFattura and returns the encrypted full
    ''' path of the published file. Any failure, from opening a connection to publishing, is logged
    ''' with the user's name and becomes an empty string, so callers must treat "" as the failure
    ''' signal rather than wait for an exception.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ''Definisce e instanzia le connessioni ai database
        Dim DBData As New Odbc.OdbcConnection
        ' DBData is opened on the company database and serves invoice, customer, causale, bank,
        ' note, DDT and VAT lookups; DBSystem is opened on the system database and is used only
        ' for the page header and the company's own bank. Both exist only for this call and are
        ' passed by reference down the layout methods.
        Dim DBSystem As New Odbc.OdbcConnection

        Try
            ' The data connection opens before the system one; if the second Open fails, the
            ' Finally block still closes the first because its State is no longer Closed.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBSystem.ConnectionString = Login.DBString
            DBSystem.Open()

            ' The header is the single source for number, date, causale, payment terms, banks,
            ' totals and the grouping choice. A non-positive Chiave is taken as a missing invoice
            ' and aborts the print through the Catch below, before any customer lookup.
            Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

            Dim AssociaRigheUguali As Boolean = False
            ' RaggruppaRighe.Si is the only value that turns merging on; any other value prints
            ' the stored invoice lines one by one with their DDT reference rows.
            If TestataFattura.RaggruppaRighe = FunzioniFattureVendita.RaggrupaRighe.Si Then AssociaRigheUguali = True

            'Compilare le proprietà dell'intestatario
            Dim Intestatario As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.Intestatario, False, True, False, False, False)
            ' The customer is loaded from IntestatarioOriginale in Intestatario address mode, with
            ' the five boolean switches passed as shown. A blank Codice after Trim is treated as a
            ' missing customer and aborts the print, with the customer key appended to the logged
            ' message.
            If Trim(Intestatario.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)

            'Composizione Nome e percorso file
            Dim NomeFileOutput As String = "FTV_" & Utility.ValidateString(TestataFattura.NumeroFattura & "_" & TestataFattura.DataFattura, TelnoVan.TelnoVan.MatchType.All) & ".pdf"
            ' The file name is appended directly to the string returned by CreatePath for the
            ' generic directory, with no separator added here.
            Dim TempOutput As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.direttorioGenerico, "GENERIC", "", "", 0, "") & NomeFileOutput

            'Crea Report
            Dim Report As New Siberix.Report.Report()

            'Compila Report
            LayoutIncompleto = False
            ' LayoutIncompleto is cleared just above because it is an instance field: after one
            ' failed print on this instance every later print would otherwise be refused. PDF
            ' fills the report in memory and never throws to this caller; its errors only set the
            ' flag.
            PDF(DBData, DBSystem, Report, TestataFattura, Intestatario, AssociaRigheUguali)
            ' Checked before Publish so that a partly built layout is never written; the thrown
            ' message carries the invoice key and lands in the Catch below, which logs it and
            ' returns an empty string.
            If LayoutIncompleto Then Throw New Exception("er_PDF_" & ChiaveFattura)
            ' Publishing to TempOutput is the step that writes the PDF; everything before it
            ' builds the report in memory.
            Report.Publish(TempOutput, Siberix.Report.FileFormat.PDF)
            DBData.Close()
            DBSystem.Close()

            ' The caller receives the path only in the form produced by CryptData, never as plain
            ' text.
            Return Utility.CryptData(TempOutput)

        Catch ex As Exception
            ' Every exception raised in the Try ends here: logged under Login.Utente, then
            ' reported to the caller as an empty string.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Runs on success and on failure alike. Connections already closed on the success path
            ' are skipped by the State check, and a connection that never opened is still Closed
            ' and is skipped too.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBSystem.State <> ConnectionState.Closed Then DBSystem.Close()
        End Try

    End Function

    ''' <summary>
    ''' Fills one A4 portrait section of the given report. Because it is Public, it can also be
    ''' called directly; the caller must then pass open connections, a loaded header and a loaded
    ''' customer. Errors are logged and end the layout early without being rethrown; they set
    ''' LayoutIncompleto, on which GeneraStampa publishes no file.
    ''' </summary>
    Public Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef DBsys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As FunzioniElementi.AnagraficaElementi, ByVal AssociaRigheUguali As Boolean)

        ' Label language follows the customer's nation code: 0 and 82 load the "it" dictionary,
        ' any other value loads "en". The new dictionary replaces the one loaded by any earlier
        ' call on this instance, and every method called below reads it.
        Try
            If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If
            ''Creazione della sezione della pagina
            Dim section As Siberix.Report.Section.ISection = Report.AddSection
            section.PageSize = Siberix.Report.PageSizes.A4
            section.PageOrientation = Siberix.Report.PageOrientation.Portrait
            ' The page header comes from PWKernel.Report, built with the same Login and fed by the
            ' system connection; its content is decided there and not in this class.
            Dim Rep As New PWKernel.Report(Login)
            Rep.Germ_Header_V(section, DBsys, "")
            ' Footer comes after the dictionary is loaded because it reads the page-number labels.
            ' A failure inside PDF_Footer is caught there, so the body is still built, but the
            ' flag it sets prevents publishing.
            PDF_Footer(section, TestataFattura, Intestatario)
            Dim containerData As Siberix.Report.IContainer = section.AddContainer("ContainerDati")
            ' All body content goes into the single container named ContainerDati; the body method
            ' catches its own errors, so this call returns normally even when the body is
            ' incomplete.
            PDF_Body(DBData, DBsys, containerData, TestataFattura, Intestatario, AssociaRigheUguali)
        Catch ex As Exception
            ' Catches failures not handled in the called methods, such as a dictionary that cannot
            ' be loaded or an error in the page header, and marks the layout incomplete instead of
            ' rethrowing to GeneraStampa.
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    ''' <summary>
    ''' Adds a repeating footer with an optional fixed notice and sets the section's page numbering
    ''' from two dictionary labels. It reads Language, so it must run after PDF has loaded the
    ''' dictionary.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)

        Try
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter()

            ' Repeat makes the footer appear on every page of the section; Height fixes its band
            ' at 20.
            Footer.Repeat = True
            Footer.Height = 20

            Dim Table As Siberix.Report.Table.ITable = Footer.AddTable(10, -3)

            ' The footer table is fixed at 575 wide, and its single optional cell takes a relative
            ' width of 80 inside it.
            Table.Width = New Siberix.Report.FixedWidth(575)


            ' The notice is printed only when both conditions hold: nation code 82 and an invoice
            ' date, compared as a yyyyMMdd number, at or after the threshold in the condition. Any
            ' other nation, including 0, or an earlier date leaves the footer table without rows.
            If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
                'Aggiungo riga alla tabella
                Dim Row As Siberix.Report.Table.IRow = Table.AddRow
                'Aggiungo cella alla riga
                Dim Cell1 As Siberix.Report.Table.ICell = Row.AddCell
                Cell1.Width = New Siberix.Report.RelativeWidth(80)
                Dim Text As Siberix.Report.Text.IText = Cell1.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                Text.Style = Style
                ' Fixed Italian text rather than a dictionary label; within this condition only
                ' customers with nation code 82 reach it, and those always get the "it" dictionary
                ' anyway.
                Text.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If

            Dim pagenumbering As New Siberix.Report.Section.PageNumbering()
            ' Template is label, placeholder {0}, label, placeholder {1}; the library fills the
            ' placeholders when the pages are rendered. Both labels are indexed directly, so a
            ' dictionary without germ_pagina or germ_di throws here and marks the layout
            ' incomplete.
            pagenumbering.Template = Language("germ_pagina") & " {0} " & Language("germ_di") & " {1}"
            pagenumbering.Style = Style
            pagenumbering.OffsetY = -3
            pagenumbering.Continue = False
            pagenumbering.SkipFirst = False
            ' Assigning the numbering object to the section is what activates it; the style,
            ' offset and flags above are all settled before this assignment.
            Section.PageNumbering = pagenumbering

        Catch ex As Exception
            ' A failure here leaves the footer partial but lets PDF continue to the body; only
            ' publishing is blocked.
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    ''' <summary>
    ''' Creates the main table inside the body container, then fills it with the document data and
    ''' with the totals footer, in that order. The Hashtable created here is handed to both steps,
    ''' by reference to the first, so whatever the data step stores in it is visible to the totals
    ''' step.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As FunzioniElementi.AnagraficaElementi, ByVal AssociaRigheUguali As Boolean)
        Try

            ' Relative width 100 stretches the table across the container; spacing of 20 on top,
            ' right and left and 5 at the bottom sets it off from the section edges.
            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable()
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            'Elenco che conterrà tutti gli imponibili nel documento

            Dim ElencoImponibili As New Hashtable

            'Composizione Body

            'DATI BODY
            PDF_Body_Dati(DBData, DBSys, TablePrincipale, TestataFattura, ElencoImponibili, AssociaRigheUguali, Intestatario)

            'FOOTER TABELLA
            PDF_Body_TabellaFooter(DBData, TablePrincipale, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            ' Reached only by failures in the table setup, since both methods called here catch
            ' their own exceptions.
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    ''' <summary>
    ''' Adds one row with one cell to the main table and nests a table in it that holds both the
    ''' document header and the line table. The causale is loaded first because both the header
    ''' title and the line amounts depend on it.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal AssociaRigheUguali As Boolean, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)

        Try
            'INTESTAZIONE

            'Aggiungo riga alla tabella
            Dim RowPrincipale As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            'Aggiungo cella alla riga
            Dim CellaPrincipale As Siberix.Report.Table.ICell = RowPrincipale.AddCell

            'TABELLA INTESTAZIONE DATI DOCUMENTO
            Dim TableIntestazione As Siberix.Report.Table.ITable = CellaPrincipale.AddTable
            ' Zero spacing keeps the nested header and line table flush with the cell of the main
            ' table.
            TableIntestazione.Spacings.All = 0

            ' Loaded once here and passed down, so the header and every line printer see the same
            ' TipoCausale and InvertiImportoImposta values.
            Dim ObjCausale As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)
            ' A causale that cannot be found throws. The Catch below logs it, and neither the
            ' header nor the lines are added, so the layout is incomplete and no file is published.
            If Trim(ObjCausale.Codice) = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)

            ' Header first, then the lines, both into TableIntestazione. If the header method
            ' fails, its own catch handles it and the line table is still added, so the body can
            ' look complete while the flag blocks publishing.
            PDF_Body_Dati_Intestazione(DBData, DBSys, TableIntestazione, TestataFattura, Intestatario, ObjCausale)

            'DATI DDT
            PDF_Body_Dati_RigheDoc(DBData, TableIntestazione, TestataFattura, ElencoImponibili, AssociaRigheUguali, ObjCausale)

        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    ''' <summary>
    ''' Builds the repeating header of the nested table: title, invoice number, date and causale on
    ''' the left, the customer block on the right, then full-width rows for payment terms with VAT
    ''' and tax codes, the customer's bank and the company's bank. Every caption comes from
    ''' Language; values come from the header, the customer and lookups on both connections.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As FunzioniElementi.AnagraficaElementi, ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita)

        Try
            ' Four styles: 12 bold for the title, 7 bold, 7 regular for the values, and 4 regular
            ' for the small captions printed above each value.
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim Style4 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 4), Siberix.Graphics.Brushes.Black)

            'DEFINIZIONE HEADER DELLA TABELLA

            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat reprints the whole block at the top of every page the line table spills onto.
            Header.Repeat = True

            Dim CellaHeader As Siberix.Report.Table.ICell = Header.AddCell
            Dim TableHeader As Siberix.Report.Table.ITable = CellaHeader.AddTable

            Dim RowHeader As Siberix.Report.Table.IRow = TableHeader.AddRow

            Dim CellaHeaderSx As Siberix.Report.Table.ICell = RowHeader.AddCell
            ' The header row splits 50/50: the left half carries the title and document data, the
            ' right half the customer block added further down.
            CellaHeaderSx.Width = New Siberix.Report.RelativeWidth(50)
            CellaHeaderSx.Paddings.Top = 10
            Dim TableCellaHeaderSx As Siberix.Report.Table.ITable = CellaHeaderSx.AddTable

            Dim RowPrimaCellaCellaHeaderSx As Siberix.Report.Table.IRow = TableCellaHeaderSx.AddRow

            Dim PrimaCellaHeaderSx As Siberix.Report.Table.ICell = RowPrimaCellaCellaHeaderSx.AddCell
            PrimaCellaHeaderSx.Width = New Siberix.Report.RelativeWidth(100)
            PrimaCellaHeaderSx.Paddings.Top = 8
            PrimaCellaHeaderSx.Paddings.Left = 3
            PrimaCellaHeaderSx.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Dim TextHeaderFattura As Siberix.Report.Text.IText = PrimaCellaHeaderSx.AddText
            TextHeaderFattura.Spacings.Bottom = 3
            TextHeaderFattura.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderFattura.Style = Style

            ' Title precedence: a causale of type Avere always prints the credit-note label, even
            ' when PreFattura is set; otherwise PreFattura selects the pre-invoice label; every
            ' other case prints the invoice label.
            If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Avere Then
                TextHeaderFattura.AddContent(Language("germ_notacredito"))
            ElseIf TestataFattura.PreFattura Then
                TextHeaderFattura.AddContent(Language("germ_prefattura"))
            Else
                TextHeaderFattura.AddContent(Language("germ_fattura"))
            End If

            ' Caption row above the values; its three cells share the left half as 25/25/50, and
            ' the value row below repeats those widths and borders so captions and values line up.
            Dim RowPrimaCellaCellaHeaderSxLayout As Siberix.Report.Table.IRow = TableCellaHeaderSx.AddRow

            Dim PrimaCellaheaderSxNumeroFattura As Siberix.Report.Table.ICell = RowPrimaCellaCellaHeaderSxLayout.AddCell
            PrimaCellaheaderSxNumeroFattura.Paddings.Vertical = 2
            PrimaCellaheaderSxNumeroFattura.Paddings.Horizontal = 3
            PrimaCellaheaderSxNumeroFattura.Width = New Siberix.Report.RelativeWidth(25)
            PrimaCellaheaderSxNumeroFattura.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            PrimaCellaheaderSxNumeroFattura.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderNumeroFattura As Siberix.Report.Text.IText = PrimaCellaheaderSxNumeroFattura.AddText
            TextHeaderNumeroFattura.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' Captions use the 4-point style so they sit small above the 7-point values.
            TextHeaderNumeroFattura.Style = Style4
            TextHeaderNumeroFattura.AddContent(Language("germ_numerofattura"))

            Dim SecondaCellaheaderSxDataFattura As Siberix.Report.Table.ICell = RowPrimaCellaCellaHeaderSxLayout.AddCell
            SecondaCellaheaderSxDataFattura.Paddings.Vertical = 2
            SecondaCellaheaderSxDataFattura.Paddings.Horizontal = 3
            SecondaCellaheaderSxDataFattura.Width = New Siberix.Report.RelativeWidth(25)
            SecondaCellaheaderSxDataFattura.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDataFattura As Siberix.Report.Text.IText = SecondaCellaheaderSxDataFattura.AddText
            TextHeaderDataFattura.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDataFattura.Style = Style4
            TextHeaderDataFattura.AddContent(Language("germ_datafattura"))

            Dim TerzaCellaheaderSxNumeroFattura As Siberix.Report.Table.ICell = RowPrimaCellaCellaHeaderSxLayout.AddCell
            TerzaCellaheaderSxNumeroFattura.Paddings.Vertical = 2
            TerzaCellaheaderSxNumeroFattura.Paddings.Horizontal = 3
            TerzaCellaheaderSxNumeroFattura.Width = New Siberix.Report.RelativeWidth(50)
            TerzaCellaheaderSxNumeroFattura.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TerzaCellaheaderSxNumeroFattura.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderCausale As Siberix.Report.Text.IText = TerzaCellaheaderSxNumeroFattura.AddText
            TextHeaderCausale.Alignment.Horizontal = Siberix.Report.Alignment.Left

            TextHeaderCausale.Style = Style4
            TextHeaderCausale.AddContent(Language("germ_causale"))
            '----------------------------------------


            Dim RowSecondaCellaCellaHeaderSxLayout As Siberix.Report.Table.IRow = TableCellaHeaderSx.AddRow

            Dim PrimaCellaheaderSxNumeroFatturaDato As Siberix.Report.Table.ICell = RowSecondaCellaCellaHeaderSxLayout.AddCell
            PrimaCellaheaderSxNumeroFatturaDato.Paddings.Vertical = 2
            PrimaCellaheaderSxNumeroFatturaDato.Paddings.Horizontal = 3
            PrimaCellaheaderSxNumeroFatturaDato.Width = New Siberix.Report.RelativeWidth(25)
            PrimaCellaheaderSxNumeroFatturaDato.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderNumeroFatturaDato As Siberix.Report.Text.IText = PrimaCellaheaderSxNumeroFatturaDato.AddText
            TextHeaderNumeroFatturaDato.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderNumeroFatturaDato.Style = Style3
            ' The invoice number is printed as stored, without formatting.
            TextHeaderNumeroFatturaDato.AddContent(TestataFattura.NumeroFattura)

            Dim SecondaCellaheaderSxDataFatturaDato As Siberix.Report.Table.ICell = RowSecondaCellaCellaHeaderSxLayout.AddCell
            SecondaCellaheaderSxDataFatturaDato.Paddings.Vertical = 2
            SecondaCellaheaderSxDataFatturaDato.Paddings.Horizontal = 3
            SecondaCellaheaderSxDataFatturaDato.Width = New Siberix.Report.RelativeWidth(25)
            Dim TextHeaderDataFatturaDato As Siberix.Report.Text.IText = SecondaCellaheaderSxDataFatturaDato.AddText
            TextHeaderDataFatturaDato.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDataFatturaDato.Style = Style3
            Dim DataFt As String = ""

            ' The date is stored as a yyyyMMdd value and printed as dd/MM/yyyy. When IsDate
            ' rejects it the cell stays empty instead of letting ParseExact throw and abort the
            ' rest of the header.
            If Utility.IsDate(TestataFattura.DataFattura) Then DataFt &= (Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy")
            TextHeaderDataFatturaDato.AddContent(DataFt)

            Dim TerzaCellaheaderSxNumeroFatturaDato As Siberix.Report.Table.ICell = RowSecondaCellaCellaHeaderSxLayout.AddCell
            TerzaCellaheaderSxNumeroFatturaDato.Paddings.Vertical = 2
            TerzaCellaheaderSxNumeroFatturaDato.Paddings.Horizontal = 3
            TerzaCellaheaderSxNumeroFatturaDato.Width = New Siberix.Report.RelativeWidth(50)
            TerzaCellaheaderSxNumeroFatturaDato.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderCausaleDato As Siberix.Report.Text.IText = TerzaCellaheaderSxNumeroFatturaDato.AddText
            TextHeaderCausaleDato.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderCausaleDato.Style = Style3

            ' A blank causale prints a single space; otherwise the DESCRIZIONE of the
            ' an_causaliven record with that CODICE is shown. Concatenating with "" turns a
            ' Nothing result into an empty string before ToString.
            If Trim(TestataFattura.Causale) <> "" Then
                TextHeaderCausaleDato.AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            Else
                TextHeaderCausaleDato.AddContent(" ")
            End If

            'INTESTATARIO

            Dim SecondaCellaheaderDx As Siberix.Report.Table.ICell = RowHeader.AddCell
            ' Right half of the header row, holding the customer caption and the address block
            ' inside a one-column table with side borders.
            SecondaCellaheaderDx.Width = New Siberix.Report.RelativeWidth(50)
            Dim TableCellaHeaderDx As Siberix.Report.Table.ITable = SecondaCellaheaderDx.AddTable

            Dim RowPrimaCellaCellaHeaderDx As Siberix.Report.Table.IRow = TableCellaHeaderDx.AddRow

            Dim PrimaCellaHeaderDx As Siberix.Report.Table.ICell = RowPrimaCellaCellaHeaderDx.AddCell
            PrimaCellaHeaderDx.Paddings.Vertical = 2
            PrimaCellaHeaderDx.Paddings.Horizontal = 3
            PrimaCellaHeaderDx.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            PrimaCellaHeaderDx.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            PrimaCellaHeaderDx.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            PrimaCellaHeaderDx.Width = New Siberix.Report.RelativeWidth(100)

            Dim TextHeaderDatiIntestatario As Siberix.Report.Text.IText = PrimaCellaHeaderDx.AddText
            TextHeaderDatiIntestatario.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDatiIntestatario.Style = Style4
            TextHeaderDatiIntestatario.AddContent(Language("germ_intestatario"))

            Dim RowSecondaCellaCellaHeaderDx As Siberix.Report.Table.IRow = TableCellaHeaderDx.AddRow

            Dim PrimaCellaHeaderDxDatiIntestatario As Siberix.Report.Table.ICell = RowSecondaCellaCellaHeaderDx.AddCell
            PrimaCellaHeaderDxDatiIntestatario.Paddings.Vertical = 2
            PrimaCellaHeaderDxDatiIntestatario.Paddings.Horizontal = 5
            PrimaCellaHeaderDxDatiIntestatario.Width = New Siberix.Report.RelativeWidth(100)
            PrimaCellaHeaderDxDatiIntestatario.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            PrimaCellaHeaderDxDatiIntestatario.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDatiIntestatarioDato As Siberix.Report.Text.IText = PrimaCellaHeaderDxDatiIntestatario.AddText
            TextHeaderDatiIntestatarioDato.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDatiIntestatarioDato.Style = Style3

            Dim IndCliente As String = ""

            Dim Indirizzo As New FunzioniElementi.AnagraficaIndirizzo
            Dim Banca As FunzioniAnagrafiche.Banca
            Dim FunzioniAnag As FunzioniAnagrafiche

            ' Only the first address of the customer is used. The guard checks for Nothing, DBNull
            ' and an empty list before indexing, so a customer without addresses prints an almost
            ' empty block instead of failing.
            If Not Intestatario.Indirizzi Is Nothing AndAlso Not Intestatario.Indirizzi Is DBNull.Value AndAlso Intestatario.Indirizzi.Count > 0 Then
                Indirizzo = CType(Intestatario.Indirizzi(0), FunzioniElementi.AnagraficaIndirizzo)
                ' The block has five lines: code, company name, street and house number joined by
                ' a comma and a space, then postcode, locality and province separated by spaces,
                ' then the nation description.
                IndCliente = Intestatario.Codice & Environment.NewLine & Intestatario.RagioneSociale & Environment.NewLine & _
                             Indirizzo.Via & ", " & Indirizzo.Civico
                IndCliente &= Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
                ' The address's own nation code is looked up in an_nazioni, so the printed nation
                ' can differ from the customer-level code that chose the language.
                IndCliente &= Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString()
            Else
                ' Without an address the cell gets two line breaks, so it still takes some
                ' vertical space.
                IndCliente = ""
                IndCliente &= Environment.NewLine
                IndCliente &= Environment.NewLine
            End If

            TextHeaderDatiIntestatarioDato.AddContent(IndCliente)

            'PRIMA RIGA CELLA MODALITà PAGAMENTO E PIVA/CODICE FISCALE
            Dim RowTerzaCellaCellaHeaderDx As Siberix.Report.Table.IRow = TableHeader.AddRow

            ' From here rows are added to TableHeader itself, so they span the full width under
            ' both halves. This row and the next split 50/25/25: payment terms, VAT number, tax
            ' code.
            Dim PrimaCellaHeaderDxModalit As Siberix.Report.Table.ICell = RowTerzaCellaCellaHeaderDx.AddCell
            PrimaCellaHeaderDxModalit.Paddings.Vertical = 2
            PrimaCellaHeaderDxModalit.Paddings.Horizontal = 3
            PrimaCellaHeaderDxModalit.Width = New Siberix.Report.RelativeWidth(50)
            PrimaCellaHeaderDxModalit.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            PrimaCellaHeaderDxModalit.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDxModalit As Siberix.Report.Text.IText = PrimaCellaHeaderDxModalit.AddText
            TextHeaderDxModalit.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxModalit.Style = Style4
            TextHeaderDxModalit.AddContent(Language("germ_modalitapagamento"))

            Dim SecondaCellaHeaderDxPiva As Siberix.Report.Table.ICell = RowTerzaCellaCellaHeaderDx.AddCell
            SecondaCellaHeaderDxPiva.Paddings.Vertical = 2
            SecondaCellaHeaderDxPiva.Paddings.Horizontal = 3
            SecondaCellaHeaderDxPiva.Width = New Siberix.Report.RelativeWidth(25)
            SecondaCellaHeaderDxPiva.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDxPiva As Siberix.Report.Text.IText = SecondaCellaHeaderDxPiva.AddText
            TextHeaderDxPiva.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxPiva.Style = Style4
            TextHeaderDxPiva.AddContent(Language("germ_piva"))


            Dim TerzaCellaHeaderDxCodiceFISCALE As Siberix.Report.Table.ICell = RowTerzaCellaCellaHeaderDx.AddCell
            TerzaCellaHeaderDxCodiceFISCALE.Paddings.Vertical = 2
            TerzaCellaHeaderDxCodiceFISCALE.Paddings.Horizontal = 3
            TerzaCellaHeaderDxCodiceFISCALE.Width = New Siberix.Report.RelativeWidth(25)
            TerzaCellaHeaderDxCodiceFISCALE.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TerzaCellaHeaderDxCodiceFISCALE.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDxCodiceFISCALE As Siberix.Report.Text.IText = TerzaCellaHeaderDxCodiceFISCALE.AddText
            TextHeaderDxCodiceFISCALE.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxCodiceFISCALE.Style = Style4
            TextHeaderDxCodiceFISCALE.AddContent(Language("germ_codfis"))


            '--

            'SECONDA RIGA MODALITà PAGAMENTO E PIVA

            Dim RowQuartaCellaCellaHeaderDx As Siberix.Report.Table.IRow = TableHeader.AddRow

            Dim PrimaCellaHeaderDxModalitSecondo As Siberix.Report.Table.ICell = RowQuartaCellaCellaHeaderDx.AddCell
            PrimaCellaHeaderDxModalitSecondo.Paddings.Vertical = 2
            PrimaCellaHeaderDxModalitSecondo.Paddings.Horizontal = 3
            PrimaCellaHeaderDxModalitSecondo.Width = New Siberix.Report.RelativeWidth(50)
            PrimaCellaHeaderDxModalitSecondo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDxModalitSecondo As Siberix.Report.Text.IText = PrimaCellaHeaderDxModalitSecondo.AddText
            TextHeaderDxModalitSecondo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxModalitSecondo.Style = Style3

            ' A payment terms code becomes the DESCRIZIONE from an_modpag; a blank code prints a
            ' single space.
            If Trim(TestataFattura.ModalitaPagamento) <> "" Then
                TextHeaderDxModalitSecondo.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            Else
                TextHeaderDxModalitSecondo.AddContent(" ")
            End If

            Dim SecondaCellaHeaderDxPivaSecondo As Siberix.Report.Table.ICell = RowQuartaCellaCellaHeaderDx.AddCell
            SecondaCellaHeaderDxPivaSecondo.Paddings.Vertical = 2
            SecondaCellaHeaderDxPivaSecondo.Paddings.Horizontal = 3
            SecondaCellaHeaderDxPivaSecondo.Width = New Siberix.Report.RelativeWidth(25)
            Dim TextHeaderDxPivaSecondo As Siberix.Report.Text.IText = SecondaCellaHeaderDxPivaSecondo.AddText
            TextHeaderDxPivaSecondo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxPivaSecondo.Style = Style3
            ' A VAT number of "" or "0" counts as absent and prints a space; any other value is
            ' printed as stored.
            If (Intestatario.PartitaIVA.ToString() <> "" AndAlso Intestatario.PartitaIVA.ToString() <> "0") Then
                TextHeaderDxPivaSecondo.AddContent(Intestatario.PartitaIVA)
            Else
                TextHeaderDxPivaSecondo.AddContent(" ")
            End If


            Dim TerzaCellaHeaderDxCodiceFISCALESecondo As Siberix.Report.Table.ICell = RowQuartaCellaCellaHeaderDx.AddCell
            TerzaCellaHeaderDxCodiceFISCALESecondo.Paddings.Vertical = 2
            TerzaCellaHeaderDxCodiceFISCALESecondo.Paddings.Horizontal = 3
            TerzaCellaHeaderDxCodiceFISCALESecondo.Width = New Siberix.Report.RelativeWidth(25)
            TerzaCellaHeaderDxCodiceFISCALESecondo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDxCodiceFISCALESecondo As Siberix.Report.Text.IText = TerzaCellaHeaderDxCodiceFISCALESecondo.AddText
            TextHeaderDxCodiceFISCALESecondo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxCodiceFISCALESecondo.Style = Style3
            ' Same rule as the VAT number: "" or "0" prints a space.
            If (Intestatario.CodiceFiscale.ToString() <> "" AndAlso Intestatario.CodiceFiscale.ToString() <> "0") Then
                TextHeaderDxCodiceFISCALESecondo.AddContent(Intestatario.CodiceFiscale)
            Else
                TextHeaderDxCodiceFISCALESecondo.AddContent(" ")
            End If


            '--

            'TERZA RIGA MODALITà PAGAMENTO E PIVA
            ' BANCA CLIENTE
            Banca = New FunzioniAnagrafiche.Banca
            ' A separate helper instance, built with the same Login as the FunzioniAnagrafiche
            ' field, performs the customer bank lookup.
            FunzioniAnag = New FunzioniAnagrafiche(Login)

            ' The customer bank is looked up only when the header names one. A named bank that
            ' cannot be found throws, so the remaining header rows are not added and the layout is
            ' flagged incomplete; with no bank named, Banca stays an empty structure and the cells
            ' below print blanks.
            If TestataFattura.BancaCliente <> "" Then
                Banca = FunzioniAnag.RecuperaBanca(DBData, TestataFattura.BancaCliente)
                If Trim(Banca.Codice) = "" Then Throw New Exception("er_RecuperaBanca_" & TestataFattura.BancaCliente)
            End If

            ' Both bank rows split 40/20/40: bank name, ABI and CAB, IBAN.
            Dim RowQuintaCellaCellaHeaderDx As Siberix.Report.Table.IRow = TableHeader.AddRow

            Dim PrimaCellaHeaderDxBancaCliente As Siberix.Report.Table.ICell = RowQuintaCellaCellaHeaderDx.AddCell
            PrimaCellaHeaderDxBancaCliente.Paddings.Vertical = 2
            PrimaCellaHeaderDxBancaCliente.Paddings.Horizontal = 3
            PrimaCellaHeaderDxBancaCliente.Width = New Siberix.Report.RelativeWidth(40)
            PrimaCellaHeaderDxBancaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            PrimaCellaHeaderDxBancaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDxBancaCliente As Siberix.Report.Text.IText = PrimaCellaHeaderDxBancaCliente.AddText
            TextHeaderDxBancaCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxBancaCliente.Style = Style3
            ' The bank name prints only when a bank was resolved, after "Vs." and the localized
            ' bank label; otherwise the cell holds a space.
            If Trim(Banca.Codice) <> "" Then
                TextHeaderDxBancaCliente.AddContent("Vs." & Language("germ_banca") & ": " & Banca.Descrizione)
            Else
                TextHeaderDxBancaCliente.AddContent(" ")
            End If


            Dim SecondaCellaHeaderDxAbiCliente As Siberix.Report.Table.ICell = RowQuintaCellaCellaHeaderDx.AddCell
            SecondaCellaHeaderDxAbiCliente.Paddings.Vertical = 2
            SecondaCellaHeaderDxAbiCliente.Paddings.Horizontal = 3
            SecondaCellaHeaderDxAbiCliente.Width = New Siberix.Report.RelativeWidth(20)
            SecondaCellaHeaderDxAbiCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDxAbiCliente As Siberix.Report.Text.IText = SecondaCellaHeaderDxAbiCliente.AddText
            TextHeaderDxAbiCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxAbiCliente.Style = Style3

            Dim AbiCli As String = " "

            If Trim(Banca.Codice) <> "" Then
                ' ABI and CAB are padded on the left with zeros to five characters: an ABI of
                ' "123" prints as "00123"; values already five characters or longer are left as
                ' they are.
                AbiCli = " ABI: " & Banca.Abi.PadLeft(5, "0"c) & " - CAB: " & Banca.Cab.PadLeft(5, "0"c)
            End If

            TextHeaderDxAbiCliente.AddContent(AbiCli)


            Dim TerzaCellaHeaderDxIbanCliente As Siberix.Report.Table.ICell = RowQuintaCellaCellaHeaderDx.AddCell
            TerzaCellaHeaderDxIbanCliente.Paddings.Vertical = 2
            TerzaCellaHeaderDxIbanCliente.Paddings.Horizontal = 3
            TerzaCellaHeaderDxIbanCliente.Width = New Siberix.Report.RelativeWidth(40)
            TerzaCellaHeaderDxIbanCliente.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TerzaCellaHeaderDxIbanCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDxIbanCliente As Siberix.Report.Text.IText = TerzaCellaHeaderDxIbanCliente.AddText
            TextHeaderDxIbanCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxIbanCliente.Style = Style3
            ' The customer IBAN comes from the customer record, not from the bank resolved above,
            ' and the label and colon are printed even when the IBAN is empty.
            TextHeaderDxIbanCliente.AddContent(Language("germ_iban") & ": " & Intestatario.AttributiFinanziari.IBAN)

            Dim CodBanca As String = ""
            Dim Iban As String = ""
            Dim Descrizione As String = ""

            Dim CodBancaApp As String = ""
            ' The company bank is read from the system connection by the header's BancaAppoggio
            ' code. Its data is used only when the returned CodiceBanca is non-blank after Trim;
            ' otherwise code, IBAN and description stay empty and the company row prints labels
            ' only. Unlike the customer bank, a missing company bank never throws.
            If TestataFattura.BancaAppoggio <> "" Then
                Dim StrutturaBancaApp As FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(DBSys, TestataFattura.BancaAppoggio, True)
                If StrutturaBancaApp.CodiceBanca.Trim <> "" Then
                    CodBanca = StrutturaBancaApp.CodiceBanca
                    Iban = StrutturaBancaApp.Iban
                    Descrizione = StrutturaBancaApp.Descrizione
                End If
            End If

            'QUARTA RIGA PER MODALITA DI PAGAMENTO
            Dim RowSestaCellaCellaHeaderDx As Siberix.Report.Table.IRow = TableHeader.AddRow

            Dim PrimaCellaHeaderDxBancaAzienda As Siberix.Report.Table.ICell = RowSestaCellaCellaHeaderDx.AddCell
            PrimaCellaHeaderDxBancaAzienda.Paddings.Vertical = 2
            PrimaCellaHeaderDxBancaAzienda.Paddings.Horizontal = 3
            PrimaCellaHeaderDxBancaAzienda.Width = New Siberix.Report.RelativeWidth(40)
            PrimaCellaHeaderDxBancaAzienda.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            PrimaCellaHeaderDxBancaAzienda.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Dim TextHeaderDxBancaAzienda As Siberix.Report.Text.IText = PrimaCellaHeaderDxBancaAzienda.AddText
            TextHeaderDxBancaAzienda.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxBancaAzienda.Style = Style3

            ' A resolved company bank without a description shows its code instead; an unresolved
            ' one clears the description, so only "Ns." and the label print.
            If CodBanca <> "" Then
                If Descrizione = "" Then Descrizione = CodBanca

            Else
                Descrizione = ""

            End If

            TextHeaderDxBancaAzienda.AddContent("Ns." & Language("germ_banca") & ": " & Descrizione)


            Dim SecondaCellaHeaderDxAbiAzienda As Siberix.Report.Table.ICell = RowSestaCellaCellaHeaderDx.AddCell
            SecondaCellaHeaderDxAbiAzienda.Paddings.Vertical = 2
            SecondaCellaHeaderDxAbiAzienda.Paddings.Horizontal = 3
            SecondaCellaHeaderDxAbiAzienda.Width = New Siberix.Report.RelativeWidth(20)
            SecondaCellaHeaderDxAbiAzienda.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDxAbiAzienda As Siberix.Report.Text.IText = SecondaCellaHeaderDxAbiAzienda.AddText
            TextHeaderDxAbiAzienda.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxAbiAzienda.Style = Style3

            ' ABI and CAB of the company bank are read from an_banche on the data connection,
            ' using the code returned by the system database, and each is zero-padded to five
            ' characters; an empty lookup result therefore pads to "00000".
            If CodBanca <> "" Then
                CodBancaApp = " ABI: "

                Dim BancaAbi As String = (Utility.GetCodeValue(DBData, "an_banche", CodBanca, "CODICE", "ABI", True, Nothing, "", -1) & "").ToString()

                CodBancaApp &= BancaAbi.PadLeft(5, "0"c)
                CodBancaApp &= " - CAB: "


                Dim BancaCab As String = (Utility.GetCodeValue(DBData, "an_banche", CodBanca, "CODICE", "CAB", True, Nothing, "", -1) & "").ToString()


                CodBancaApp &= BancaCab.PadLeft(5, "0"c)

            Else
                ' Without a company bank the captions still print, giving " ABI:  - CAB: " with no
                ' numbers.
                CodBancaApp = " ABI: "
                CodBancaApp &= " - CAB: "

            End If


            TextHeaderDxAbiAzienda.AddContent(CodBancaApp)


            Dim TerzaCellaHeaderDxIbanAzienda As Siberix.Report.Table.ICell = RowSestaCellaCellaHeaderDx.AddCell
            TerzaCellaHeaderDxIbanAzienda.Paddings.Vertical = 2
            TerzaCellaHeaderDxIbanAzienda.Paddings.Horizontal = 3
            TerzaCellaHeaderDxIbanAzienda.Width = New Siberix.Report.RelativeWidth(40)
            TerzaCellaHeaderDxIbanAzienda.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TerzaCellaHeaderDxIbanAzienda.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim TextHeaderDxIbanAzienda As Siberix.Report.Text.IText = TerzaCellaHeaderDxIbanAzienda.AddText
            TextHeaderDxIbanAzienda.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeaderDxIbanAzienda.Style = Style3


            ' The company IBAN follows the label when present; otherwise the label and colon stand
            ' alone.
            If Iban <> "" Then
                TextHeaderDxIbanAzienda.AddContent(Language("germ_iban") & ": " & Iban)
            Else
                TextHeaderDxIbanAzienda.AddContent(Language("germ_iban") & ": ")
            End If


        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Appends the line table under the header: column captions, the invoice lines in one of two
    ''' modes, an optional block of associated DDTs, the divider and a closing row that draws the
    ''' bottom border of every column.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal AssociaRigheUguali As Boolean, ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita)

        Try

            'Aggiungo riga alla tabella
            Dim RowPrincipale As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            'Aggiungo cella alla riga
            Dim CellaPrincipale As Siberix.Report.Table.ICell = RowPrincipale.AddCell
            ' The line table is nested in its own row and cell of the outer table; its top border
            ' and vertical spacing of 3 separate it from the header above.
            Dim TablePrincipaleRDoc As Siberix.Report.Table.ITable = CellaPrincipale.AddTable()
            TablePrincipaleRDoc.Spacings.Vertical = 3
            TablePrincipaleRDoc.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            'HEADER TABELLA RIGHE DOCUMENTO
            PDF_Body_Dati_RigheDoc_Header(TablePrincipaleRDoc)

            ' AssociaRigheUguali chooses the printer: the merged mode prints lines regrouped by
            ' product, price, VAT and discounts, the other mode prints each stored line with DDT
            ' reference rows. Both add rows with the same eight column widths as the captions, and
            ' both add to the same ElencoImponibili.
            If (AssociaRigheUguali) Then
                PDF_Body_DatiDoc_RigheDoc_Dati_AssociaRigheUguali(DBData, TablePrincipaleRDoc, TestataFattura, ElencoImponibili, ObjCausale)
            Else
                'DATI TABELLA RIGHE DOCUMENTO
                PDF_Body_DatiDoc_RigheDoc_Dati(DBData, TablePrincipaleRDoc, TestataFattura, ElencoImponibili, ObjCausale)
            End If

            ' StampaSeparatore stays True unless the DDT block is printed. The DDT list is fetched
            ' only in merged mode; in the other mode each DDT already gets a reference row above
            ' its lines.
            Dim StampaSeparatore As Boolean = True
            If AssociaRigheUguali Then
                'ELENCO DDT ASSOCIATE
                Dim ListaDdt As SortedList = FunzioniFattureVendita.RecuperaDDTAssociateAFattura(DBData, TestataFattura.Chiave)
                ' An empty list prints no block and keeps the column separators in the closing
                ' row.
                If (ListaDdt.Count > 0) Then
                    PDF_Body_Dati_DDTAssociate(DBData, TablePrincipaleRDoc, TestataFattura, ListaDdt)
                    StampaSeparatore = False
                End If
            End If


            'DIVIDER TABELLA RIGHE DOCUMENTO
            PDF_Body_DatiDoc_Divider(DBData, TablePrincipaleRDoc, TestataFattura)

            'FOOTER TABELLA RIGHE DOCUMENTO
            Dim RowTerza As Siberix.Report.Table.IRow = TablePrincipaleRDoc.AddRow
            ' Closing row with the eight widths 7/43/5/10/10/10/10/5, summing to 100. Every cell
            ' gets a bottom border; inner right borders follow StampaSeparatore, while the last
            ' cell always has one so the frame stays closed on the right.
            Dim CellaEspositoreTarghetta As Siberix.Report.Table.ICell = RowTerza.AddCell
            CellaEspositoreTarghetta.Width = New Siberix.Report.RelativeWidth(7)
            CellaEspositoreTarghetta.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaEspositoreTarghetta.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            If StampaSeparatore Then
                CellaEspositoreTarghetta.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            End If

            Dim GroupUnEspositoI As Siberix.Report.IGroup = CellaEspositoreTarghetta.AddGroup()
            ' The first cell holds a group at 100% relative height containing a stretcher, the
            ' library element that expands to take available space, so the closing row can grow
            ' and carry the column borders down.
            GroupUnEspositoI.Height = New Siberix.Report.RelativeHeight(100)
            Dim StretcherRicevuteClilente As Siberix.Report.IStretcher = GroupUnEspositoI.AddStretcher
            CellaEspositoreTarghetta = RowTerza.AddCell
            CellaEspositoreTarghetta.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            If StampaSeparatore Then
                CellaEspositoreTarghetta.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            End If
            CellaEspositoreTarghetta.Width = New Siberix.Report.RelativeWidth(43)
            CellaEspositoreTarghetta = RowTerza.AddCell
            CellaEspositoreTarghetta.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            If StampaSeparatore Then
                CellaEspositoreTarghetta.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            End If
            CellaEspositoreTarghetta.Width = New Siberix.Report.RelativeWidth(5)
            CellaEspositoreTarghetta = RowTerza.AddCell
            CellaEspositoreTarghetta.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            If StampaSeparatore Then
                CellaEspositoreTarghetta.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            End If
            CellaEspositoreTarghetta.Width = New Siberix.Report.RelativeWidth(10)
            CellaEspositoreTarghetta = RowTerza.AddCell
            CellaEspositoreTarghetta.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            If StampaSeparatore Then
                CellaEspositoreTarghetta.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            End If
            CellaEspositoreTarghetta.Width = New Siberix.Report.RelativeWidth(10)
            CellaEspositoreTarghetta = RowTerza.AddCell
            CellaEspositoreTarghetta.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            If StampaSeparatore Then
                CellaEspositoreTarghetta.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            End If
            CellaEspositoreTarghetta.Width = New Siberix.Report.RelativeWidth(10)
            CellaEspositoreTarghetta = RowTerza.AddCell
            CellaEspositoreTarghetta.Width = New Siberix.Report.RelativeWidth(10)
            If StampaSeparatore Then
                CellaEspositoreTarghetta.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            End If
            CellaEspositoreTarghetta.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaEspositoreTarghetta = RowTerza.AddCell
            CellaEspositoreTarghetta.Width = New Siberix.Report.RelativeWidth(5)
            CellaEspositoreTarghetta.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaEspositoreTarghetta.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the line table's repeating caption row with eight grey cells whose relative widths
    ''' 7/43/5/10/10/10/10/5 match every data row added later. Changing a width here without
    ''' changing every row printer would misalign the columns.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)

        Try
            'DEFINIZIONE HEADER DELLA TABELLA
            Dim Style5 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' A single LightGray brush is shared by all eight caption cells.
            Dim Sfondo As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(Drawing.Color.LightGray))

            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat reprints the captions at the top of each page; it is set again at the end
            ' with the same value.
            Header.Repeat = True

            Dim Cell As Siberix.Report.Table.ICell = Header.AddCell
            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable
            Table.Spacings.All = 0

            Dim RowUniHeader As Siberix.Report.Table.IRow = Table.AddRow

            'Aggiungo cella a sx ESPOSITORE O TARGHETTA 
            Dim CellEspositoreTarghettaHeader As Siberix.Report.Table.ICell = RowUniHeader.AddCell
            CellEspositoreTarghettaHeader.Background.Brush = Sfondo
            CellEspositoreTarghettaHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellEspositoreTarghettaHeader.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellEspositoreTarghettaHeader.Width = New Siberix.Report.RelativeWidth(7)
            CellEspositoreTarghettaHeader.Paddings.Vertical = 3
            CellEspositoreTarghettaHeader.Paddings.Horizontal = 3
            CellEspositoreTarghettaHeader.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TextCellEspositoreTarghettaHeader As Siberix.Report.Text.IText = CellEspositoreTarghettaHeader.AddText
            TextCellEspositoreTarghettaHeader.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCellEspositoreTarghettaHeader.Style = Style5
            ' The code caption is the fixed text "Cod" and the unit caption the fixed "UM"; the
            ' other six captions come from Language and throw if the label is missing.
            TextCellEspositoreTarghettaHeader.AddContent("Cod")

            'Aggiungo cella ESPOSITORE O TARGHETTA
            Dim CellEspositoreTarghettaDati As Siberix.Report.Table.ICell = RowUniHeader.AddCell
            CellEspositoreTarghettaDati.Background.Brush = Sfondo
            CellEspositoreTarghettaDati.Width = New Siberix.Report.RelativeWidth(43)
            CellEspositoreTarghettaDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellEspositoreTarghettaDati.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellEspositoreTarghettaDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellEspositoreTarghettaDati.Paddings.Vertical = 3
            CellEspositoreTarghettaDati.Paddings.Horizontal = 3
            CellEspositoreTarghettaDati.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TextCellEspositoreTarghettaDati As Siberix.Report.Text.IText = CellEspositoreTarghettaDati.AddText
            TextCellEspositoreTarghettaDati.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCellEspositoreTarghettaDati.Style = Style5
            TextCellEspositoreTarghettaDati.AddContent(Language("germ_articolo"))

            'Aggiungo cella UNITà DI MISURA
            Dim CellUnitàdiMisuraDatiHeader As Siberix.Report.Table.ICell = RowUniHeader.AddCell
            CellUnitàdiMisuraDatiHeader.Background.Brush = Sfondo
            CellUnitàdiMisuraDatiHeader.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellUnitàdiMisuraDatiHeader.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellUnitàdiMisuraDatiHeader.Width = New Siberix.Report.RelativeWidth(5)
            CellUnitàdiMisuraDatiHeader.Paddings.Vertical = 3
            CellUnitàdiMisuraDatiHeader.Paddings.Horizontal = 3
            CellUnitàdiMisuraDatiHeader.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TextCellUnitàdiMisuraDatiHeader As Siberix.Report.Text.IText = CellUnitàdiMisuraDatiHeader.AddText
            TextCellUnitàdiMisuraDatiHeader.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCellUnitàdiMisuraDatiHeader.Style = Style5
            TextCellUnitàdiMisuraDatiHeader.AddContent("UM")

            'Aggiungo cella QUANTITA
            Dim CellQuantitàDatiHeader As Siberix.Report.Table.ICell = RowUniHeader.AddCell
            CellQuantitàDatiHeader.Background.Brush = Sfondo
            CellQuantitàDatiHeader.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellQuantitàDatiHeader.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellQuantitàDatiHeader.Width = New Siberix.Report.RelativeWidth(10)
            CellQuantitàDatiHeader.Paddings.Vertical = 3
            CellQuantitàDatiHeader.Paddings.Horizontal = 3
            CellQuantitàDatiHeader.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TextCellQuantitàDatiHeader As Siberix.Report.Text.IText = CellQuantitàDatiHeader.AddText
            TextCellQuantitàDatiHeader.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCellQuantitàDatiHeader.Style = Style5
            TextCellQuantitàDatiHeader.AddContent(Language("germ_quantita"))

            'Aggiungo cella PREZZO
            Dim CellPrezzoDatiHeader As Siberix.Report.Table.ICell = RowUniHeader.AddCell
            CellPrezzoDatiHeader.Background.Brush = Sfondo
            CellPrezzoDatiHeader.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPrezzoDatiHeader.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPrezzoDatiHeader.Width = New Siberix.Report.RelativeWidth(10)
            CellPrezzoDatiHeader.Paddings.Vertical = 3
            CellPrezzoDatiHeader.Paddings.Horizontal = 3
            CellPrezzoDatiHeader.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TextCellPrezzoDatiHeader As Siberix.Report.Text.IText = CellPrezzoDatiHeader.AddText
            TextCellPrezzoDatiHeader.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCellPrezzoDatiHeader.Style = Style5
            TextCellPrezzoDatiHeader.AddContent(Language("germ_prezzo"))

            'Aggiungo cella SCONTI
            Dim CellScontiDatiHeader As Siberix.Report.Table.ICell = RowUniHeader.AddCell
            CellScontiDatiHeader.Background.Brush = Sfondo
            CellScontiDatiHeader.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellScontiDatiHeader.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellScontiDatiHeader.Width = New Siberix.Report.RelativeWidth(10)
            CellScontiDatiHeader.Paddings.Vertical = 3
            CellScontiDatiHeader.Paddings.Horizontal = 3
            CellScontiDatiHeader.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TextCellScontiDatiHeader As Siberix.Report.Text.IText = CellScontiDatiHeader.AddText
            TextCellScontiDatiHeader.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCellScontiDatiHeader.Style = Style5
            TextCellScontiDatiHeader.AddContent(Language("germ_sconti"))

            'Aggiungo cella IMPORTO
            Dim CellImportoDatiHeader As Siberix.Report.Table.ICell = RowUniHeader.AddCell
            CellImportoDatiHeader.Background.Brush = Sfondo
            CellImportoDatiHeader.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellImportoDatiHeader.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellImportoDatiHeader.Width = New Siberix.Report.RelativeWidth(10)
            CellImportoDatiHeader.Paddings.Vertical = 3
            CellImportoDatiHeader.Paddings.Horizontal = 3
            CellImportoDatiHeader.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TextCellImportoDatiHeader As Siberix.Report.Text.IText = CellImportoDatiHeader.AddText
            TextCellImportoDatiHeader.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCellImportoDatiHeader.Style = Style5
            TextCellImportoDatiHeader.AddContent(Language("germ_importo"))

            'Aggiungo cella IVA
            Dim CellIvaDatiHeader As Siberix.Report.Table.ICell = RowUniHeader.AddCell
            CellIvaDatiHeader.Background.Brush = Sfondo
            CellIvaDatiHeader.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIvaDatiHeader.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIvaDatiHeader.Width = New Siberix.Report.RelativeWidth(5)
            CellIvaDatiHeader.Paddings.Vertical = 3
            CellIvaDatiHeader.Paddings.Horizontal = 3
            CellIvaDatiHeader.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TextCellIvaDatiHeader As Siberix.Report.Text.IText = CellIvaDatiHeader.AddText
            TextCellIvaDatiHeader.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCellIvaDatiHeader.Style = Style5
            TextCellIvaDatiHeader.AddContent(Language("germ_iva"))

            Header.Repeat = True

        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the invoice in stored line order: notes marked TESTATA, then for each line an
    ''' optional DDT reference row, the line itself, component rows for DistintaBase lines and the
    ''' line's detail notes; then notes marked FONDO, one row per advance payment and a final blank
    ''' row.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita)

        Try

            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim text As Siberix.Report.Text.IText

            'AGGIUNGO LE NOTE INTESTATE ALLA FATTURA
            Dim ListaNoteFattura As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TipoCommento, FunzioniCommenti.NoteDaRecuperare.NoteFattura)
            ' The invoice notes are fetched once and scanned twice: first for TESTATA notes before
            ' the lines, later for FONDO notes after them.
            Dim Nota As FunzioniCommenti.Nota

            For Each Nota In ListaNoteFattura
                ' A note prints only when POSIZIONE, trimmed, equals the exact uppercase text and
                ' FATTURA, trimmed and lower-cased, equals "true". Appending "" turns a Nothing
                ' value into "" before Trim; POSIZIONE is compared case-sensitively, so "testata"
                ' would not match.
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString().Trim.ToLower() = "true" Then
                    row = Table.AddRow

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ' Besides the text cell, each note row adds six empty bordered cells with the
                    ' standard widths so the vertical column lines run through it.
                    Cell.Width = New Siberix.Report.RelativeWidth(7)

                    Cell = row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(43)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    text = Cell.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = Style3
                    text.AddContent(Nota.Nota)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


                End If
            Next

            'COMPILAZIONE DELLE RIGHE

            Dim TotalePreImporto As Decimal = 0
            Dim TotIva As Decimal = 0

            ' A DDT reference row is emitted every time ChiaveDDT changes from the previous line,
            ' so the lines of one DDT get a single reference only when they arrive next to each
            ' other in the order this call returns them.
            Dim ListaRigheFattura As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TipoCommento, "", "")
            Dim RigaFattura As FunzioniFattureVendita.RigaFattura

            ' Starts empty, so the first line always counts as a change of DDT.
            Dim ChiaveDDT As String = ""

            For Each RigaFattura In ListaRigheFattura

                If ChiaveDDT <> RigaFattura.ChiaveDDT.ToString Then
                    ChiaveDDT = RigaFattura.ChiaveDDT.ToString

                    Dim ObjDDt As New FunzioniDDTVendita.TestataDDTVendita

                    ' A key of 0 or less marks a line without DDT: it updates ChiaveDDT but prints
                    ' no reference row. A positive key whose DDT cannot be loaded throws, and the
                    ' remaining lines are not printed.
                    If CDbl(ChiaveDDT) > 0 Then
                        ObjDDt = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
                        If ObjDDt.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")
                        'TESTATA RIGA------------------------------------------------------------------------------
                        row = Table.AddRow
                        'TARGHETTA ESPISITORE RIGA RISPOSTA
                        Cell = row.AddCell

                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New Siberix.Report.RelativeWidth(7)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle


                        'ARTICOLO RIGA DI RISPOSTA
                        Cell = row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(43)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        text = Cell.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        text.Style = Style3
                        Dim Riferimento As String = ""

                        ' Reference text is "Riferimento " followed by the number label, the DDT
                        ' number, the date label and the date. When the dictionary lacks numddt or
                        ' dataddt the bare key name is printed instead, so a missing label never
                        ' throws here.
                        Riferimento = "Riferimento "
                        If Language.ContainsKey("numddt") Then
                            Riferimento &= Language("numddt")
                        Else
                            Riferimento &= "numddt"
                        End If
                        Riferimento &= " " & ObjDDt.NumeroDDT & " "
                        If Language.ContainsKey("dataddt") Then
                            Riferimento &= Language("dataddt")
                        Else
                            Riferimento &= "dataddt"
                        End If

                        ' The DDT date is parsed as yyyyMMdd without an IsDate check; a malformed
                        ' date throws here and the remaining lines are not printed.
                        Riferimento &= " " & (Date.ParseExact(ObjDDt.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy")

                        text.AddContent(Riferimento)


                        Cell = row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New Siberix.Report.RelativeWidth(5)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Cell = row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Cell = row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Cell = row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Cell = row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(10)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Cell = row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(5)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    End If

                End If


                'DESCRIZZIONE PRINCIPALE RIGA
                Dim descr As String = ""
                ' The description is the line's own DescrizioneProdotto, printed as stored.
                descr = RigaFattura.DescrizioneProdotto


                row = Table.AddRow

                'TARGHETTA ESPISITORE RIGA RISPOSTA
                Cell = row.AddCell
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(7)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                text.Style = Style3
                ' The first column holds the product code, centred.
                text.AddContent(RigaFattura.Prodotto)

                'ARTICOLO RIGA DI RISPOSTA
                Cell = row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(43)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                text.Style = Style3
                text.AddContent(descr)

                'UNITà DI MISURA
                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                text.Style = Style3
                ' LineaText lines leave the unit cell empty; every other type prints the stored
                ' unit.
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.LineaText Then text.AddContent(RigaFattura.UnitaMisura)

                'QUANTITA
                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                ' Quantity prints only when it is above zero and the line is Prodotto,
                ' DistintaBase or LineaText; other types and zero or negative quantities leave the
                ' cell without text. Example: 3 with two quantity decimals prints 3.00.
                If RigaFattura.Quantita > 0 AndAlso (RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DistintaBase OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.LineaText) Then
                    text = Cell.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Style = Style3

                    text.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))

                End If


                'PREZZO
                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = Style3
                ' A zero price leaves the price cell empty, and the amount cell below stays empty
                ' too.
                If RigaFattura.Prezzo <> 0 Then
                    text.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
                End If

                'SCONTI

                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = Style3

                Dim TextSconti As String = ""

                ' Only the first three discounts are shown. Each is followed by "%", and every one
                ' after the first is preceded by a comma: 10 and 5 with two decimals give
                ' "10.00%,5.00%". A zero first discount with a non-zero second one yields
                ' "5.00%". Discounts 4 to 9 are never printed.
                If RigaFattura.Sconto1 <> 0 Then
                    TextSconti = TextSconti & RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
                End If
                If RigaFattura.Sconto2 <> 0 Then
                    TextSconti = TextSconti & If(TextSconti = "", "", ",") & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
                End If
                If RigaFattura.Sconto3 <> 0 Then
                    TextSconti = TextSconti & If(TextSconti = "", "", ",") & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
                End If

                text.AddContent(TextSconti)

                'IMPORTO
                Cell = row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle


                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = Style3

                ' The amount prints only for non-LineaText lines with a non-zero price. A causale
                ' with InvertiImportoImposta shows zero with the value decimals, a free (Omaggio)
                ' line shows the localized omaggio label, and any other line shows VaTot.
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.LineaText AndAlso RigaFattura.Prezzo <> 0 Then
                    If ObjCausale.InvertiImportoImposta Then
                        TotIva = 0
                        text.AddContent(Math.Round(0D, 2).ToString("N" & NumeroDecimaliValori))
                    ElseIf RigaFattura.Omaggio Then
                        TotIva = 0
                        text.AddContent(Language("omaggio"))
                    Else
                        TotIva = RigaFattura.VaTot
                        ' VaTot is first rounded to two places with Math.Round's default to-even
                        ' rule, then formatted with the value decimals: 12.345 rounds to 12.34 and
                        ' prints as 12.340 with three decimals, while 12.355 rounds to 12.36.
                        text.AddContent(Math.Round(TotIva, 2).ToString("N" & NumeroDecimaliValori))
                    End If
                End If


                'SIMBOLO IVA
                Cell = row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle


                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = Style3

                Dim Esen As String = ""

                ' The VAT column shows the ESENZIONE text of the code in an_assogiva when one
                ' exists; otherwise, or when the line has no code, it shows the code itself, which
                ' may be empty.
                If (RigaFattura.CodiceIva & "").Trim <> "" Then
                    Esen = Utility.GetCodeValue(DBData, "an_assogiva", RigaFattura.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
                End If

                If (Esen & "").ToString.Trim = "" Then
                    text.AddContent(RigaFattura.CodiceIva)
                Else
                    text.AddContent(Esen)
                End If

                'ESPLODIDISTINTA 
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DistintaBase Then
                    ' Component rows for a DistintaBase line follow right under it, then the
                    ' line's detail notes; both helpers catch their own errors, so a failure in
                    ' them does not stop the next invoice line.
                    PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, RigaFattura)
                End If

                'COMMENTO RIGA DETTAGLIATA
                PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)

            Next

            ' Second pass over the same notes, now for FONDO notes, printed after all lines with
            ' the same eight-cell layout.
            For Each Nota In ListaNoteFattura
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString().Trim.ToLower() = "true" Then
                    row = Table.AddRow

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(7)

                    Cell = row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(43)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    text = Cell.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = Style3
                    text.AddContent(Nota.Nota)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)


                End If
            Next

            'PER STORICO ACCONTI
            Dim SQL As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave

            ' Advance payments are read from dt_fatven_acco for this invoice's key; each row
            ' becomes one note-style line inside the table.
            Dim cmd As New Odbc.OdbcCommand(SQL, DBData)
            Dim DA As New Odbc.OdbcDataAdapter(cmd)
            Dim DT As New DataTable

            DA.Fill(DT)

            Dim ItmDt As System.Data.DataRow
            ' One row per advance, in the order the query returns them, since the query has no
            ' ORDER BY.
            For Each ItmDt In DT.Rows
                'AGGIUNGI RIGA VUOTA
                row = Table.AddRow

                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(7)

                Cell = row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(43)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                text.Style = Style3
                ' The text joins the DATA column, parsed as yyyyMMdd and shown as dd/MM/yyyy, with
                ' VALORE formatted with the value decimals; the fixed Italian wording does not
                ' follow the loaded dictionary.
                text.AddContent("Già pagato con acconto in data " & (Date.ParseExact(ItmDt("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & _
                                "  " & Decimal.Parse(ItmDt("VALORE")).ToString("N" & NumeroDecimaliValori))

                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)

                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)

            Next

            'AGGIUNGI RIGA VUOTA
            row = Table.AddRow

            ' A final empty row with the eight column cells leaves a blank line inside the frame
            ' before the closing row added by PDF_Body_Dati_RigheDoc.
            Cell = row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(7)

            Cell = row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(43)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = Cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style3
            text.AddContent("")

            Cell = row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(5)

            Cell = row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Width = New Siberix.Report.RelativeWidth(5)


        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one row per note attached to an invoice line, in list order, each with the standard
    ''' eight cells. The note text goes through AddRichContent, unlike the invoice notes, which use
    ''' plain AddContent.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)

        Try
            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim text As Siberix.Report.Text.IText

            'DESCRIZIONI
            For Each nota As FunzioniCommenti.Nota In RigaFattura.ListaNote

                ' A note prints when RIPORTASUFATTURA reads "true" after Trim and lower-casing and
                ' its TIPONOTA is not NoteCondizioniFattura. The "0" prefix gives an empty type
                ' the value "0", while a type such as "3" becomes "03", which keeps the same
                ' numeric value in the comparison.
                If (nota.CampiCodice("RIPORTASUFATTURA") & "").ToString().Trim.ToLower() = "true" AndAlso ("0" & nota.CampiCodice("TIPONOTA")).Trim() <> FunzioniCommenti.TipoNota.NoteCondizioniFattura Then
                    row = Table.AddRow

                    'ESPOSITORE TARGHETTA
                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(7)

                    'Aggiungo cella ARTICOLO
                    Cell = row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(43)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    text = Cell.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = Style3
                    text.AddRichContent(nota.Nota)

                    'CELLA UNITA DI MISURA
                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    'CELLA QUANTITA
                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    'CELLA PREZZO
                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    'CELLA SCONTI
                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    'CELLA VALORE
                    Cell = row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    'CELLA IVA
                    Cell = row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                End If

            Next

        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Lists the components stored for a DistintaBase line in dt_fatven_rows_dis: a caption row
    ''' when at least one component exists, then one row per component with code, description in the
    ''' session language, unit and quantity scaled by the parent line.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)

        Try
            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim text As Siberix.Report.Text.IText


            ' Components are selected by the parent line's Chiave, compared as quoted text.
            Dim SQL As String = "SELECT * FROM dt_fatven_rows_dis " & _
                                "WHERE CHIAVERIGA='" & RigaFattura.Chiave & "'"

            Dim cmd As New Odbc.OdbcDataAdapter(SQL, DBData)
            Dim DT As New DataTable

            cmd.Fill(DT)

            ' With no components nothing is added, not even the caption row.
            If DT.Rows.Count > 0 Then
                row = Table.AddRow

                'ESPOSITORE TARGHETTA
                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(7)

                'Aggiungo cella ARTICOLO
                Cell = row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(43)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                text.Style = Style3

                ' The caption comes from the compostoda label, indexed directly.
                text.AddContent(Language("compostoda"))

                'CELLA UNITA DI MISURA
                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)

                'CELLA QUANTITA
                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                'CELLA PREZZO
                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                'CELLA SCONTI
                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                'CELLA VALORE
                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                'CELLA IVA
                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)

            End If

            Dim Descrizione As String = ""
            For Each Rigaddt As DataRow In DT.Rows

                Descrizione = ""

                ' Each component is reloaded as a product to get its unit and descriptions. The
                ' description is the first whose language equals Login.Lingua ignoring case and
                ' whose type is the general description or the additional notes; when none matches
                ' the cell stays empty.
                Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Rigaddt("PRODOTTO"), True, True)
                For Each desc As FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
                    If desc.Lingua.ToLower = Login.Lingua.ToLower Then
                        If desc.TipoDescrizione = FunzioniProdotti.TipoDesc.DescrizioneProdottoGenerale OrElse desc.TipoDescrizione = FunzioniProdotti.TipoDesc.NoteAggiuntiveProdotto Then
                            Descrizione = desc.Valore
                            Exit For
                        End If
                    End If
                Next


                row = Table.AddRow

                'ESPOSITORE TARGHETTA
                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(7)
                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = Style3
                ' The component code is right-aligned, unlike the centred code of the parent line.
                text.AddContent(Rigaddt("PRODOTTO").ToString())

                'Aggiungo cella ARTICOLO
                Cell = row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(43)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                text.Style = Style3
                text.AddContent(Descrizione)

                'CELLA UNITA DI MISURA
                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = Style3
                ' The unit comes from the component's product record, not from the component row.
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.LineaText Then text.AddContent(Prodotto.UnitaMisura)

                'CELLA QUANTITA
                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = Style3
                ' Quantity is COEFFICIENTE times the parent line's quantity, formatted with the
                ' value decimals, not the quantity decimals: 2.5 per unit on a line of 4 prints
                ' 10.00 with two decimals.
                text.AddContent(Decimal.Parse(Rigaddt("COEFFICIENTE") * RigaFattura.Quantita).ToString("N" & NumeroDecimaliValori))

                'CELLA PREZZO
                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                'CELLA SCONTI
                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                'CELLA VALORE
                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                'CELLA IVA
                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)


            Next

        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the line table's divider: a band with a top border and the centred continuation label
    ''' framed by dashes. The label is indexed directly from Language.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_Divider(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)

        Try
            Dim Style2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim Divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            ' Fixed height 120 and Inner are the divider's own settings; its content is a single
            ' bordered cell holding the text.
            Divider.Height = New Siberix.Report.FixedHeight(120)
            Divider.Inner = True
            Dim Cell As Siberix.Report.Table.ICell = Divider.AddCell
            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable()
            Table.Spacings.All = 0
            Table.Paddings.All = 0
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            'Aggiungo cella alla riga
            Dim Cella As Siberix.Report.Table.ICell = Row.AddCell

            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim TextCella As Siberix.Report.Text.IText = Cella.AddText
            TextCella.Style = Style2
            TextCella.Alignment = Siberix.Report.TextAlignment.Center
            TextCella.AddContent("--------------- " & Language("germ_continuaallaprossimapagina") & " ---------------")

        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Wrapper with its own catch, so a failure in the totals marks the layout incomplete without
    ''' touching the body rows already added.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        Try

            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style4 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            'COMPILAZIONE TOTALE

            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one 90-high row to the main table with three blocks: due dates with amounts, the VAT
    ''' summary and the grand total. It also walks ElencoImponibili and computes a tax per VAT code
    ''' from the an_assogiva rate.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)

        Try
            Dim Style5 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style6 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style7 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 4), Siberix.Graphics.Brushes.Black)

            Dim row As Siberix.Report.Table.IRow = Table.AddRow
            ' The whole totals row has a fixed height of 90, whatever the number of due dates or
            ' VAT rows.
            row.Height = New Siberix.Report.FixedHeight(90)
            Dim text As Siberix.Report.Text.IText

            'IMPOSTE TOTALI
            Dim TotImp As Decimal
            TotImp = 0

            ' Each entry maps a VAT code (key) to a taxable amount (value). The description is
            ' code, " - ", the additional description, "<br>" and the main description; without an
            ' additional description it is code, " - " and the main description.
            If Not ElencoImponibili Is Nothing Then
                Dim ElementoHash As DictionaryEntry
                For Each ElementoHash In ElencoImponibili
                    Dim CodIva As String = ""

                    Dim DescAgg As String = Utility.GetCodeValue(DBData, "an_assogiva", ElementoHash.Key.ToString(), "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""

                    If (DescAgg & "").Trim <> "" Then
                        CodIva = ElementoHash.Key.ToString() & " - " & DescAgg & "<br>" & (Utility.GetCodeValue(DBData, "an_assogiva", ElementoHash.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)).ToString()
                    Else
                        CodIva = ElementoHash.Key.ToString() & " - " & (Utility.GetCodeValue(DBData, "an_assogiva", ElementoHash.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)).ToString()

                    End If
                    Dim ImponByAssIva As Decimal = ElementoHash.Value
                    ' The rate is read from the ALIQUOTA field and converted with CDec, so a rate
                    ' that cannot be converted throws and ends the totals row.
                    Dim PercIvaByCodIva As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", ElementoHash.Key, "CODICE", "ALIQUOTA", True, Nothing, "", -1))

                    ' Tax is taxable/100 times rate, rounded to two places away from zero: 1234.56
                    ' at 22 gives 271.6032, so 271.60; 10.25 at 10 gives exactly 1.025, so 1.03
                    ' rather than the to-even 1.02.
                    Dim ImpostaPerAliquota As Decimal = Math.Round((ImponByAssIva / 100) * PercIvaByCodIva, 2, MidpointRounding.AwayFromZero)
                    TotImp += ImpostaPerAliquota

                    Dim RiepilogoIva As New DescIvaImponibileImposto With {.Desc = CodIva, .Imponibile = ImponByAssIva, .Imposta = ImpostaPerAliquota}
                Next
            End If



            'IMPOSTA SCADENZE MODALITA PAGAMENTO FATTURA
            'COMPILE CELLA A
            Dim CellaA As Siberix.Report.Table.ICell = row.AddCell
            ' The due-date block takes relative width 30, the VAT block 40 and the total block 30,
            ' summing to 100.
            CellaA.Width = New Siberix.Report.RelativeWidth(30)
            CellaA.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaA.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaA.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaA.Paddings.Vertical = 1
            CellaA.Paddings.Horizontal = 1
            CellaA.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim TableCellaA As Siberix.Report.Table.ITable = CellaA.AddTable
            Dim RowCellaA As Siberix.Report.Table.IRow = TableCellaA.AddRow
            Dim CellaAScadenza As Siberix.Report.Table.ICell = RowCellaA.AddCell
            CellaAScadenza.Paddings.Vertical = 1
            CellaAScadenza.Paddings.Horizontal = 1
            CellaAScadenza.Width = New Siberix.Report.RelativeWidth(50)
            text = CellaAScadenza.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style7
            text.AddContent(Language("germ_scadenze"))

            Dim CellaAScadenzaDato As Siberix.Report.Table.ICell = RowCellaA.AddCell
            CellaAScadenzaDato.Paddings.Vertical = 1
            CellaAScadenzaDato.Paddings.Horizontal = 1
            CellaAScadenzaDato.Width = New Siberix.Report.RelativeWidth(50)
            text = CellaAScadenzaDato.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style7
            text.AddContent(Language("germ_importoscadenza"))

            Dim Scadenza As Int32 = 1


            ' Due dates are filled only for a positive invoice key; otherwise the block keeps just
            ' its caption row.
            If TestataFattura.Chiave > 0 Then

                ' Two sources: the invoice's own due-date list and the credit schedule for the
                ' invoice. The first wins when it has entries; the schedule is used only when the
                ' first is empty or Nothing; a single blank row is added when both are empty.
                Dim Scadenze As ArrayList = FunzioniScadenziari.PrelevaScadenzeFattura(DBData, Nothing, CStr(TestataFattura.Chiave), FunzioniScadenziari.TipoScadenziario.crediti)
                Dim ScadenzeFatt As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)

                Dim ObjScadenzaFatt As New FunzioniFattureVendita.ScadenzaFatturaVendita
                Dim ObjScadenza As New FunzioniScadenziari.Scadenza
                Dim ObjScadenzaOld As New FunzioniModalitaPagamento.Scadenza

                If Not ScadenzeFatt Is Nothing AndAlso ScadenzeFatt.Count > 0 Then

                    ' Each due date is printed as dd/MM/yyyy on the left and its amount on the
                    ' right with a right padding of 3.
                    For ScadenzaX As Integer = 0 To ScadenzeFatt.Count - 1
                        RowCellaA = TableCellaA.AddRow
                        ObjScadenzaFatt = CType(ScadenzeFatt(ScadenzaX), FunzioniFattureVendita.ScadenzaFatturaVendita)

                        CellaAScadenza = RowCellaA.AddCell
                        CellaAScadenza.Paddings.Vertical = 1
                        CellaAScadenza.Paddings.Horizontal = 1
                        CellaAScadenza.Width = New Siberix.Report.RelativeWidth(50)
                        text = CellaAScadenza.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        text.Style = Style7
                        text.AddContent((Date.ParseExact(ObjScadenzaFatt.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy"))

                        CellaAScadenzaDato = RowCellaA.AddCell
                        CellaAScadenzaDato.Paddings.Vertical = 1
                        CellaAScadenzaDato.Paddings.Horizontal = 1
                        CellaAScadenzaDato.Width = New Siberix.Report.RelativeWidth(50)
                        text = CellaAScadenzaDato.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        text.Style = Style7
                        text.Paddings.Right = 3
                        ' Negative amounts print as their absolute value, so -150 shows as 150.00
                        ' with two value decimals; no sign is ever printed.
                        If ObjScadenzaFatt.Importo < 0 Then
                            text.AddContent((ObjScadenzaFatt.Importo * -1).ToString("N" & NumeroDecimaliValori))
                        Else
                            text.AddContent(ObjScadenzaFatt.Importo.ToString("N" & NumeroDecimaliValori))
                        End If
                    Next

                ElseIf Not Scadenze Is Nothing AndAlso Scadenze.Count <> 0 Then

                    ' Same layout for the schedule entries, with the same absolute-value rule for
                    ' amounts.
                    For ScadenzaX As Integer = 0 To Scadenze.Count - 1
                        RowCellaA = TableCellaA.AddRow
                        ObjScadenza = CType(Scadenze(ScadenzaX), FunzioniScadenziari.Scadenza)

                        CellaAScadenza = RowCellaA.AddCell
                        CellaAScadenza.Paddings.Vertical = 1
                        CellaAScadenza.Paddings.Horizontal = 1
                        CellaAScadenza.Width = New Siberix.Report.RelativeWidth(50)
                        text = CellaAScadenza.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        text.Style = Style7

                        If ObjScadenza.Importo < 0 Then
                            text.AddContent((Date.ParseExact(ObjScadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy"))
                        Else
                            text.AddContent((Date.ParseExact(ObjScadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy"))
                        End If

                        CellaAScadenzaDato = RowCellaA.AddCell
                        CellaAScadenzaDato.Paddings.Vertical = 1
                        CellaAScadenzaDato.Paddings.Horizontal = 1
                        CellaAScadenzaDato.Width = New Siberix.Report.RelativeWidth(50)
                        text = CellaAScadenzaDato.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        text.Style = Style7
                        text.Paddings.Right = 3
                        If ObjScadenza.Importo < 0 Then
                            text.AddContent((ObjScadenza.Importo * -1).ToString("N" & NumeroDecimaliValori))
                        Else
                            text.AddContent((ObjScadenza.Importo).ToString("N" & NumeroDecimaliValori))
                        End If

                    Next
                Else
                    ' A blank row keeps the block from being only a caption when no due dates
                    ' exist.
                    RowCellaA = TableCellaA.AddRow
                    CellaAScadenza = RowCellaA.AddCell
                    CellaAScadenza.Paddings.Vertical = 1
                    CellaAScadenza.Paddings.Horizontal = 1
                    CellaAScadenza.Width = New Siberix.Report.RelativeWidth(50)
                    text = CellaAScadenza.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = Style7
                    text.AddContent(" ")

                    CellaAScadenzaDato = RowCellaA.AddCell
                    CellaAScadenzaDato.Paddings.Vertical = 1
                    CellaAScadenzaDato.Paddings.Horizontal = 1
                    CellaAScadenzaDato.Width = New Siberix.Report.RelativeWidth(50)
                    text = CellaAScadenzaDato.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Paddings.Right = 3
                    text.Style = Style7
                    text.AddContent(" ")
                End If

            End If

            'COMPILA CELLA IVA
            'COMPILAZIONE INTESTAZIONE TABELLA IVA
            Dim Cella_Iva As Siberix.Report.Table.ICell = row.AddCell
            ' The VAT cell is always added, whatever the invoice key; it takes its figures from
            ' the invoice's CoGe tax list.
            StampaCellaIva(DBData, Cella_Iva, TestataFattura)
            'COMPILA CELLA TOTALE
            If TestataFattura.Chiave > 0 Then
                ' The total block is drawn by StampaCellaTotale only for a positive invoice key.
                Dim cellaTotale As Siberix.Report.Table.ICell = row.AddCell
                StampaCellaTotale(cellaTotale, TestataFattura)
            Else

                ' Otherwise two bordered cells of widths 10 and 15 holding single spaces take the
                ' place of the total block.
                CellaA = row.AddCell
                CellaA.Width = New Siberix.Report.RelativeWidth(10)
                CellaA.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaA.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaA.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaA.Paddings.Vertical = 3
                CellaA.Paddings.Horizontal = 3
                CellaA.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = CellaA.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = Style5
                text.AddContent(" ")


                Dim CellaB As Siberix.Report.Table.ICell = row.AddCell
                CellaB.Width = New Siberix.Report.RelativeWidth(15)
                CellaB.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaB.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaB.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaB.Paddings.Vertical = 3
                CellaB.Paddings.Horizontal = 3
                CellaB.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = CellaB.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                text.Style = Style5
                text.AddContent(" ")
            End If


        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Lists the DDTs associated with the invoice under a bold caption. The outer SortedList is
    ''' keyed by a two-character prefix plus a code, and each value is an inner SortedList of DDT
    ''' entries keyed by a yyyyMMdd date.
    ''' </summary>
    Private Sub PDF_Body_Dati_DDTAssociate(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal ListaIndirizzo_DDT As SortedList)

        Try
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            Dim row As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim Cell As Siberix.Report.Table.ICell = row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(100)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim tableCellaBlocco As Siberix.Report.Table.ITable = Cell.AddTable()
            ' The block is one full-width cell with left and right borders, so it continues the
            ' line table's frame; its nested table adds the top border.
            tableCellaBlocco.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim rowCella As Siberix.Report.Table.IRow = tableCellaBlocco.AddRow
            Dim cellTesto As Siberix.Report.Table.ICell = rowCella.AddCell
            cellTesto.Paddings.Top = 20
            cellTesto.Paddings.Bottom = 5
            Dim TextCella As Siberix.Report.Text.IText = cellTesto.AddText
            TextCella.Style = Style
            ' The caption ends with a line break, and each customer line starts with another.
            TextCella.AddContent(Language("germ_bloccoddtassociate") & Environment.NewLine)

            'scorro le righe della lista indirizzi
            Dim dict As DictionaryEntry
            ' Outer entries are visited in the SortedList's key order, so the groups print sorted
            ' by their prefixed key.
            For Each dict In ListaIndirizzo_DDT
                Dim DataDDT As String = ""

                'primo livello
                rowCella = tableCellaBlocco.AddRow
                Dim cellaDataBollaCorrente As Siberix.Report.Table.ICell = rowCella.AddCell
                cellaDataBollaCorrente.Paddings.Vertical = 1
                cellaDataBollaCorrente.Paddings.Horizontal = 1
                cellaDataBollaCorrente.Width = New Siberix.Report.RelativeWidth(100)
                Dim TextCellaDataBollaCorrente As Siberix.Report.Text.IText = cellaDataBollaCorrente.AddText
                TextCellaDataBollaCorrente.Style = Style3
                TextCellaDataBollaCorrente.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Dim IndirizzoIntestDdt As FunzioniElementi.AnagraficaIndirizzo = New FunzioniElementi.AnagraficaIndirizzo 'rappresenta il codice indirizzo nella tabella indirizzi
                Dim AnagTerzoIndirizzoIntest As FunzioniElementi.AnagraficaElementi = New FunzioniElementi.AnagraficaElementi 'rappresenta il terzo collegato all'indirizzo

                ' Keys starting with "I-" name an address: the address is loaded and its element
                ' becomes the third party. Any other key is also stripped of its first two
                ' characters and used as the element code directly. Either way a blank Codice from
                ' the lookup throws and ends the block.
                If dict.Key.ToString().StartsWith("I-") Then
                    ' DictionaryEntry is a structure, so changing Key alters only this loop's
                    ' copy; the SortedList keeps its original keys.
                    dict.Key = dict.Key.ToString.Remove(0, 2)
                    'l'intestatario è un indirizzo
                    IndirizzoIntestDdt = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, dict.Key.ToString)
                    'preleva anagrafica indirizzo da IndirizzoIntestatario 
                    AnagTerzoIndirizzoIntest = FunzioniElementi.PrelevaAnagraficaElementi(DBData, IndirizzoIntestDdt.Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.Terzo, False, True, False, False, False)
                    If AnagTerzoIndirizzoIntest.Codice = "" Then Throw New Exception("er_prelevaAnagraficaElemento_" & IndirizzoIntestDdt.Elemento)
                Else
                    dict.Key = dict.Key.ToString.Remove(0, 2)
                    'l'intestatario è un terzo
                    AnagTerzoIndirizzoIntest = FunzioniElementi.PrelevaAnagraficaElementi(DBData, dict.Key, FunzioniElementi.ModalitaRecuperoindirizzi.Terzo, False, True, False, False, False)
                    If AnagTerzoIndirizzoIntest.Codice = "" Then Throw New Exception("er_prelevaAnagraficaElemento_" & dict.Key.ToString)
                End If

                Dim TestoMostra As String = ""
                ' Line text is code and company name, followed by CIG and CUP when present: both
                ' give " - CIG: x - CUP: y", only one gives just that part, neither adds nothing.
                If (AnagTerzoIndirizzoIntest.Codice & "").Trim <> "" Then
                    TestoMostra = Environment.NewLine & AnagTerzoIndirizzoIntest.Codice & " - " & AnagTerzoIndirizzoIntest.RagioneSociale

                    If AnagTerzoIndirizzoIntest.AttributiFinanziari.Cig <> "" AndAlso AnagTerzoIndirizzoIntest.AttributiFinanziari.Cup <> "" Then
                        TestoMostra &= " - CIG: " & AnagTerzoIndirizzoIntest.AttributiFinanziari.Cig & " - CUP: " & AnagTerzoIndirizzoIntest.AttributiFinanziari.Cup
                    ElseIf AnagTerzoIndirizzoIntest.AttributiFinanziari.Cig <> "" AndAlso AnagTerzoIndirizzoIntest.AttributiFinanziari.Cup = "" Then
                        TestoMostra &= " - CIG: " & AnagTerzoIndirizzoIntest.AttributiFinanziari.Cig
                    ElseIf AnagTerzoIndirizzoIntest.AttributiFinanziari.Cig = "" AndAlso AnagTerzoIndirizzoIntest.AttributiFinanziari.Cup <> "" Then
                        TestoMostra &= " - CUP: " & AnagTerzoIndirizzoIntest.AttributiFinanziari.Cup
                    End If

                    TextCellaDataBollaCorrente.AddContent(TestoMostra)
                End If

                'secondo livello
                Dim ListaBolleConsegneCollegate As New SortedList

                ' The inner list is used as stored; each entry prints one row, the date in a
                ' 10-wide cell and the entry's value text in a 90-wide cell.
                ListaBolleConsegneCollegate = dict.Value
                For Each dict2 As DictionaryEntry In ListaBolleConsegneCollegate
                    'predo i valori e compilo
                    DataDDT = Date.ParseExact(dict2.Key, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")

                    ' The inner key was parsed as yyyyMMdd just above; a key in any other form
                    ' throws and stops the block.
                    rowCella = tableCellaBlocco.AddRow
                    cellaDataBollaCorrente = rowCella.AddCell
                    cellaDataBollaCorrente.Paddings.Vertical = 1
                    cellaDataBollaCorrente.Paddings.Horizontal = 1
                    cellaDataBollaCorrente.Width = New Siberix.Report.RelativeWidth(10)
                    TextCellaDataBollaCorrente = cellaDataBollaCorrente.AddText
                    TextCellaDataBollaCorrente.Style = Style2
                    TextCellaDataBollaCorrente.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextCellaDataBollaCorrente.AddContent(DataDDT)

                    cellaDataBollaCorrente = rowCella.AddCell
                    cellaDataBollaCorrente.Paddings.Vertical = 1
                    cellaDataBollaCorrente.Paddings.Horizontal = 1
                    cellaDataBollaCorrente.Width = New Siberix.Report.RelativeWidth(90)
                    TextCellaDataBollaCorrente = cellaDataBollaCorrente.AddText
                    TextCellaDataBollaCorrente.Style = Style2
                    TextCellaDataBollaCorrente.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextCellaDataBollaCorrente.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ' The entry's value is printed through ToString as is.
                    TextCellaDataBollaCorrente.AddContent(dict2.Value.ToString)

                Next

            Next

        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the lines in merged mode: TESTATA notes first, then lines fetched in product, price,
    ''' VAT and discount order and regrouped by RicalcolaRigheConRaggruppamento, then FONDO notes,
    ''' advances and a blank row, in the same layout as the line-by-line printer. No DDT reference
    ''' rows are printed here.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_AssociaRigheUguali(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita)
        Try

            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim text As Siberix.Report.Text.IText

            'AGGIUNGO LE NOTE INTESTATE ALLA FATTURA
            Dim ListaNoteFattura As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TipoCommento, FunzioniCommenti.NoteDaRecuperare.NoteFattura)
            Dim Nota As FunzioniCommenti.Nota

            ' Same note filter as the line-by-line printer: exact POSIZIONE and a FATTURA field
            ' reading "true".
            For Each Nota In ListaNoteFattura
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString().Trim.ToLower() = "true" Then
                    row = Table.AddRow

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(7)

                    Cell = row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(43)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    text = Cell.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = Style3
                    text.AddContent(Nota.Nota)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                End If
            Next

            'UNISCE TUTTE LE RIGHE UGUALI NEL DOCUMENTO

            Dim ListaRigheFatturaProdotto As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVenditaOrdinatePerProdottoPrezzoIvaSconto(DBData, TestataFattura.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TipoCommento, "")

            ' Regrouping receives the header as well as the lines; a Nothing result throws, so the
            ' lines, FONDO notes and advances of this method are all skipped.
            ListaRigheFatturaProdotto = FunzioniFattureVendita.RicalcolaRigheConRaggruppamento(ListaRigheFatturaProdotto, TestataFattura)
            If ListaRigheFatturaProdotto Is Nothing Then Throw New Exception("er_RicalcolaRigheConRaggruppamento")

            Dim RigaFatturaProdotto As FunzioniFattureVendita.RigaFattura
            For Each RigaFatturaProdotto In ListaRigheFatturaProdotto
                ' Rows with a non-positive Chiave are skipped; every other row is drawn by
                ' StampaRigaProdotto, which also adds components and detail notes.
                If RigaFatturaProdotto.Chiave > 0 Then StampaRigaProdotto(DBData, Table, RigaFatturaProdotto, ElencoImponibili, ObjCausale)
            Next

            For Each Nota In ListaNoteFattura
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString().Trim.ToLower() = "true" Then
                    row = Table.AddRow

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(7)

                    Cell = row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(43)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    text = Cell.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = Style3
                    text.AddContent(Nota.Nota)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)


                End If
            Next

            ' Advances are printed the same way as in the line-by-line mode.
            Dim SQL As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave

            Dim cmd As New Odbc.OdbcCommand(SQL, DBData)
            Dim DA As New Odbc.OdbcDataAdapter(cmd)
            Dim DT As New DataTable

            DA.Fill(DT)

            Dim ItmDt As System.Data.DataRow
            For Each ItmDt In DT.Rows
                'AGGIUNGI RIGA VUOTA
                row = Table.AddRow

                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(7)

                Cell = row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(43)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                text.Style = Style3
                text.AddContent("Già pagato con acconto in data " & (Date.ParseExact(ItmDt("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & _
                                "  " & Decimal.Parse(ItmDt("VALORE")).ToString("N" & NumeroDecimaliValori))

                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)

                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)

            Next

            'AGGIUNGI RIGA VUOTA
            row = Table.AddRow

            Cell = row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(7)

            Cell = row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(43)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = Cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style3
            text.AddContent("")

            Cell = row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(5)

            Cell = row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Width = New Siberix.Report.RelativeWidth(5)

        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when two lines match on product, price, VAT code, ScontoNC, all nine
    ''' discounts, line type and the Omaggio flag. Quantity, description and unit are not compared,
    ''' so two lines differing only in quantity count as equal.
    ''' </summary>
    Private Function ProdottoUgualeAlPrecedente(ByVal RigaFattura As FunzioniFattureVendita.RigaFattura, ByVal OldRigaFattura As FunzioniFattureVendita.RigaFattura) As Boolean

        Try
            ' Comparison stops at the first differing field and returns False.
            If RigaFattura.Prodotto <> OldRigaFattura.Prodotto Then Return False
            If RigaFattura.Prezzo <> OldRigaFattura.Prezzo Then Return False
            If RigaFattura.CodiceIva <> OldRigaFattura.CodiceIva Then Return False
            If RigaFattura.ScontoNC <> OldRigaFattura.ScontoNC Then Return False

            If RigaFattura.Sconto1 <> OldRigaFattura.Sconto1 Then Return False
            If RigaFattura.Sconto2 <> OldRigaFattura.Sconto2 Then Return False
            If RigaFattura.Sconto3 <> OldRigaFattura.Sconto3 Then Return False
            If RigaFattura.Sconto4 <> OldRigaFattura.Sconto4 Then Return False
            If RigaFattura.Sconto5 <> OldRigaFattura.Sconto5 Then Return False
            If RigaFattura.Sconto6 <> OldRigaFattura.Sconto6 Then Return False
            If RigaFattura.Sconto7 <> OldRigaFattura.Sconto7 Then Return False
            If RigaFattura.Sconto8 <> OldRigaFattura.Sconto8 Then Return False
            If RigaFattura.Sconto9 <> OldRigaFattura.Sconto9 Then Return False
            If RigaFattura.TipoRiga <> OldRigaFattura.TipoRiga Then Return False
            If RigaFattura.Omaggio <> OldRigaFattura.Omaggio Then Return False

            Return True
        Catch ex As Exception
            ' Unlike the layout methods, this catch does not set LayoutIncompleto; it logs and
            ' answers False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Draws one invoice line in merged mode with the same eight cells, rules and formats as the
    ''' line-by-line printer, then its components when it is a DistintaBase line, then its detail
    ''' notes.
    ''' </summary>
    Private Sub StampaRigaProdotto(ByVal DBData As Odbc.OdbcConnection, ByVal Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura, ByRef ElencoImponibili As Hashtable, ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita)

        Try
            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim text As Siberix.Report.Text.IText
            Dim descr As String = ""
            ' The description is printed as stored in the regrouped line.
            descr = RigaFattura.DescrizioneProdotto

            row = Table.AddRow

            'ESPOSITORE TARGHETTA
            Cell = row.AddCell
            text = Cell.AddText
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            text = Cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = Style3
            text.AddContent(RigaFattura.Prodotto)

            'Aggiungo cella ARTICOLO
            Cell = row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(43)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            text = Cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style3
            text.AddContent(descr)

            'Aggiungo cella UNITA DI MISURA
            Cell = row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            text = Cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = Style3
            If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.LineaText Then text.AddContent(RigaFattura.UnitaMisura)

            'Aggiungo cella QUANTITA
            Cell = row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' Quantity follows the same rule as the other printer: above zero and of type
            ' Prodotto, DistintaBase or LineaText; the value is the one in the row returned by
            ' RicalcolaRigheConRaggruppamento.
            If RigaFattura.Quantita > 0 AndAlso (RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DistintaBase OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.LineaText) Then
                text = Cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = Style3
                text.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))
            End If

            'Aggiungo cella PREZZO
            Cell = row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            text = Cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style3
            ' A zero price leaves the price cell empty, and the amount cell below stays empty too.
            If RigaFattura.Prezzo <> 0 Then
                text.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
            End If

            'Aggiungo cella SCONTI
            Cell = row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = Cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style3

            Dim TextSconti As String = ""

            ' Discount text follows the same three-discount rule as the line-by-line printer.
            If RigaFattura.Sconto1 <> 0 Then
                TextSconti = TextSconti & RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
            End If

            If RigaFattura.Sconto2 <> 0 Then
                TextSconti = TextSconti & If(TextSconti = "", "", ",") & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
            End If

            If RigaFattura.Sconto3 <> 0 Then
                TextSconti = TextSconti & If(TextSconti = "", "", ",") & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
            End If

            text.AddContent(TextSconti)

            'Aggiungo cella IMPORTO
            Cell = row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            text = Cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style3
            ' The amount rule mirrors the line-by-line printer: zero for a causale with
            ' InvertiImportoImposta, the omaggio label for free lines, otherwise VaTot rounded to
            ' two places to even, each only for non-LineaText lines with a non-zero price.
            If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.LineaText AndAlso RigaFattura.Prezzo <> 0 Then
                If ObjCausale.InvertiImportoImposta Then
                    text.AddContent(Math.Round(0D, 2).ToString("N" & NumeroDecimaliValori))
                ElseIf RigaFattura.Omaggio Then
                    text.AddContent(Language("omaggio"))
                Else
                    text.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N" & NumeroDecimaliValori))
                End If

            End If

            'Aggiungo cella VALOREIVA
            Cell = row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            text = Cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style3
            Dim Esen As String = ""

            ' The VAT column shows the code's ESENZIONE text when an_assogiva has one, otherwise
            ' the code itself.
            If (RigaFattura.CodiceIva & "").Trim <> "" Then
                Esen = Utility.GetCodeValue(DBData, "an_assogiva", RigaFattura.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
            End If

            If (Esen & "").ToString.Trim = "" Then
                text.AddContent(RigaFattura.CodiceIva)
            Else
                text.AddContent(Esen)
            End If

            'ESPLODIDISTINTA 
            If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DistintaBase Then
                ' Components are added only for DistintaBase lines, directly under the line and
                ' before its detail notes.
                PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, RigaFattura)
            End If

            'COMMENTO RIGA DETTAGLIATA
            PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)

        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the VAT summary: a caption row, one row per entry of the invoice's CoGe tax list with
    ''' code and description, taxable amount and tax, blank filler rows, and a total row whose
    ''' figures are the sums of the printed rows.
    ''' </summary>
    Private Sub StampaCellaIva(ByRef DBData As Odbc.OdbcConnection, ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim Style5 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style6 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style7 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            'COMPILE CELLA B
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim TableCellaB As Siberix.Report.Table.ITable = Cell.AddTable
            Dim Row As Siberix.Report.Table.IRow = TableCellaB.AddRow
            Dim CellaIva As Siberix.Report.Table.ICell = Row.AddCell
            CellaIva.Paddings.Vertical = 1
            CellaIva.Paddings.Horizontal = 1
            ' Column widths 35/28/9/28: description, taxable amount, an empty spacer, tax.
            CellaIva.Width = New Siberix.Report.RelativeWidth(35)

            Dim text As Siberix.Report.Text.IText = CellaIva.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = Style7
            text.AddContent(Language("germ_iva"))

            Dim CellaImponibile As Siberix.Report.Table.ICell = Row.AddCell
            CellaImponibile.Paddings.Vertical = 1
            CellaImponibile.Paddings.Horizontal = 1
            CellaImponibile.Width = New Siberix.Report.RelativeWidth(28)
            text = CellaImponibile.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style7
            text.AddContent(Language("germ_imponibile"))

            Dim CellaImposta As Siberix.Report.Table.ICell = Row.AddCell
            CellaImposta.Paddings.Vertical = 1
            CellaImposta.Paddings.Horizontal = 1
            CellaImposta.Width = New Siberix.Report.RelativeWidth(9)
            text = CellaImposta.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style7
            text.AddContent(" ")

            Dim CellaImposta1 As Siberix.Report.Table.ICell = Row.AddCell
            CellaImposta1.Paddings.Vertical = 1
            CellaImposta1.Paddings.Horizontal = 1
            CellaImposta1.Width = New Siberix.Report.RelativeWidth(28)

            text = CellaImposta1.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = Style7
            text.AddContent(Language("germ_imposta"))

            'IMPOSTE TOTALI
            Dim CountIva1 As Int32 = 0
            Dim TotaleImponibile As Decimal = 0
            Dim TotaleImposta As Decimal = 0
            Dim ListaCoGeImposteFat As ArrayList = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBData, TestataFattura.Chiave)

            ' Each entry adds its Importo to TotaleImponibile and its Imposta to TotaleImposta, so
            ' the total row shows exactly the sum of the printed rows: 100.00 and 50.00 taxable
            ' with 22.00 and 5.00 tax give 150.00 and 27.00.
            If Not ListaCoGeImposteFat Is Nothing AndAlso ListaCoGeImposteFat.Count > 0 Then
                For Each CoGeImposte As FunzioniFattureVendita.CoGeImposteFat In ListaCoGeImposteFat
                    CountIva1 = CountIva1 + 1
                    Row = TableCellaB.AddRow
                    CellaIva = Row.AddCell
                    CellaIva.Paddings.Vertical = 1
                    CellaIva.Paddings.Horizontal = 1
                    CellaIva.Width = New Siberix.Report.RelativeWidth(35)
                    text = CellaIva.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = Style7
                    ' The description is CodIva, " - " and the DESCRIZIONE of that code in
                    ' an_assogiva.
                    text.AddContent((CoGeImposte.CodIva & " - " & Utility.GetCodeValue(DBData, "an_assogiva", CoGeImposte.CodIva, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())

                    CellaImponibile = Row.AddCell
                    CellaImponibile.Paddings.Vertical = 1
                    CellaImponibile.Paddings.Horizontal = 1
                    CellaImponibile.Width = New Siberix.Report.RelativeWidth(28)
                    text = CellaImponibile.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Style = Style7
                    text.AddContent(CoGeImposte.Importo.ToString("N" & NumeroDecimaliValori))
                    TotaleImponibile = TotaleImponibile + CoGeImposte.Importo

                    CellaImposta = Row.AddCell
                    CellaImposta.Paddings.Vertical = 1
                    CellaImposta.Paddings.Horizontal = 1
                    CellaImposta.Width = New Siberix.Report.RelativeWidth(9)
                    text = CellaImposta.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = Style7
                    text.AddContent(" ")

                    CellaImposta1 = Row.AddCell
                    CellaImposta1.Paddings.Vertical = 1
                    CellaImposta1.Paddings.Horizontal = 1
                    CellaImposta1.Width = New Siberix.Report.RelativeWidth(28)
                    text = CellaImposta1.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Style = Style7

                    text.AddContent(CoGeImposte.Imposta.ToString("N" & NumeroDecimaliValori))
                    TotaleImposta = TotaleImposta + CoGeImposte.Imposta
                Next
            End If

            ' Filler rows run from CountIva1 to 3 inclusive, so 0 entries add four blank rows, 1
            ' adds three and 2 adds two; with 3 or more entries none are added.
            If CountIva1 < 3 Then
                For CountIvaIncrement As Int32 = CountIva1 To 3
                    Row = TableCellaB.AddRow
                    CellaIva = Row.AddCell
                    CellaIva.Paddings.Vertical = 1
                    CellaIva.Paddings.Horizontal = 1
                    CellaIva.Width = New Siberix.Report.RelativeWidth(100)
                    text = CellaIva.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = Style7
                    text.AddContent(" ")

                Next

            End If

            ' Total row: the localized totale label, with top borders over the two amount columns
            ' only.
            Row = TableCellaB.AddRow
            CellaIva = Row.AddCell
            CellaIva.Paddings.Vertical = 1
            CellaIva.Paddings.Horizontal = 1
            CellaIva.Width = New Siberix.Report.RelativeWidth(35)

            text = CellaIva.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = Style7
            text.AddContent(Language("totale"))

            CellaImponibile = Row.AddCell
            CellaImponibile.Paddings.Vertical = 1
            CellaImponibile.Paddings.Horizontal = 1
            CellaImponibile.Width = New Siberix.Report.RelativeWidth(28)
            CellaImponibile.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            text = CellaImponibile.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style7
            text.AddContent(TotaleImponibile.ToString("N" & NumeroDecimaliValori))

            CellaImposta = Row.AddCell
            CellaImposta.Paddings.Vertical = 1
            CellaImposta.Paddings.Horizontal = 1
            CellaImposta.Width = New Siberix.Report.RelativeWidth(9)
            text = CellaImposta.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style7
            text.AddContent(" ")

            CellaImposta1 = Row.AddCell
            CellaImposta1.Paddings.Vertical = 1
            CellaImposta1.Paddings.Horizontal = 1
            CellaImposta1.Width = New Siberix.Report.RelativeWidth(28)
            CellaImposta1.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            text = CellaImposta1.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style7
            text.AddContent(TotaleImposta.ToString("N" & NumeroDecimaliValori))

        Catch ex As Exception
            LayoutIncompleto = True
            ' This catch and the one in StampaCellaTotale log under the fixed user name "PWNET"
            ' instead of Login.Utente.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the grand-total block from header figures only: taxable total, payment discount,
    ''' total tax, optional withholding, a blank spacer and the total due, each row as label,
    ''' currency code and amount in 40/15/45 widths.
    ''' </summary>
    Private Sub StampaCellaTotale(ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim Style2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style5 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style6 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim Style7 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            'COMPILE CELLA D
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            ' Borders.All frames this block on all four sides, while the due-date and VAT blocks
            ' leave their right side open.
            Cell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim tableTotale As Siberix.Report.Table.ITable = Cell.AddTable
            Dim Row As Siberix.Report.Table.IRow = tableTotale.AddRow
            Dim CellaTotaleProvvisorioDescrizione As Siberix.Report.Table.ICell = Row.AddCell
            CellaTotaleProvvisorioDescrizione.Width = New Siberix.Report.RelativeWidth(40)
            CellaTotaleProvvisorioDescrizione.Paddings.Vertical = 1
            CellaTotaleProvvisorioDescrizione.Paddings.Horizontal = 1
            CellaTotaleProvvisorioDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim text As Siberix.Report.Text.IText = CellaTotaleProvvisorioDescrizione.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style7
            ' Labels guarded with ContainsKey fall back to the key text without the germ_ prefix,
            ' so a missing label never throws in this block.
            If Language.ContainsKey("germ_totaleimponibile") Then
                text.AddContent(Language("germ_totaleimponibile"))
            Else
                text.AddContent("totaleimponibile")
            End If

            text.AddContent(": ")

            Dim CellaTotalProvisorioValuta As Siberix.Report.Table.ICell = Row.AddCell
            CellaTotalProvisorioValuta.Width = New Siberix.Report.RelativeWidth(15)
            CellaTotalProvisorioValuta.Paddings.Vertical = 1
            CellaTotalProvisorioValuta.Paddings.Horizontal = 1
            CellaTotalProvisorioValuta.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = CellaTotalProvisorioValuta.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style7
            text.AddContent(TestataFattura.Valuta)

            Dim CellaValoreProvvisorio As Siberix.Report.Table.ICell = Row.AddCell
            CellaValoreProvvisorio.Width = New Siberix.Report.RelativeWidth(45)
            CellaValoreProvvisorio.Paddings.Vertical = 1
            CellaValoreProvvisorio.Paddings.Horizontal = 1
            CellaValoreProvvisorio.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = CellaValoreProvvisorio.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style7
            ' TestataFattura.Totale is shown as the taxable total.
            text.AddContent(Decimal.Parse(TestataFattura.Totale).ToString("N" & NumeroDecimaliValori))

            Row = tableTotale.AddRow
            CellaTotaleProvvisorioDescrizione = Row.AddCell
            CellaTotaleProvvisorioDescrizione.Width = New Siberix.Report.RelativeWidth(40)
            CellaTotaleProvvisorioDescrizione.Paddings.Vertical = 1
            CellaTotaleProvvisorioDescrizione.Paddings.Horizontal = 1
            CellaTotaleProvvisorioDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = CellaTotaleProvvisorioDescrizione.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style7
            If Language.ContainsKey("germ_scontopagamento") Then
                text.AddContent(Language("germ_scontopagamento"))
            Else
                text.AddContent("scontopagamento")
            End If

            ' The discount percentage is appended only when non-zero and with no decimals: 2
            ' prints " 2%", while zero prints only the label.
            If TestataFattura.ScontoPagamento <> 0 Then
                text.AddContent(" " & TestataFattura.ScontoPagamento.ToString("N0") & "%")
            End If
            text.AddContent(": ")

            CellaTotalProvisorioValuta = Row.AddCell
            CellaTotalProvisorioValuta.Width = New Siberix.Report.RelativeWidth(15)
            CellaTotalProvisorioValuta.Paddings.Vertical = 1
            CellaTotalProvisorioValuta.Paddings.Horizontal = 1
            CellaTotalProvisorioValuta.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = CellaTotalProvisorioValuta.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style7
            text.AddContent(TestataFattura.Valuta)

            CellaValoreProvvisorio = Row.AddCell
            CellaValoreProvvisorio.Width = New Siberix.Report.RelativeWidth(45)
            CellaValoreProvvisorio.Paddings.Vertical = 1
            CellaValoreProvvisorio.Paddings.Horizontal = 1
            CellaValoreProvvisorio.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = CellaValoreProvvisorio.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style7
            ' The discount amount always carries a leading minus sign, even when zero: 0 prints as
            ' -0.00 with two decimals.
            text.AddContent("-" & Decimal.Parse(TestataFattura.vaScontoPag).ToString("N" & NumeroDecimaliValori))

            Row = tableTotale.AddRow
            CellaTotaleProvvisorioDescrizione = Row.AddCell
            CellaTotaleProvvisorioDescrizione.Width = New Siberix.Report.RelativeWidth(40)
            CellaTotaleProvvisorioDescrizione.Paddings.Vertical = 1
            CellaTotaleProvvisorioDescrizione.Paddings.Horizontal = 1
            CellaTotaleProvvisorioDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = CellaTotaleProvvisorioDescrizione.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style7
            If Language.ContainsKey("germ_totaleimposta") Then
                text.AddContent(Language("germ_totaleimposta"))
            Else
                text.AddContent("totaleimposta")
            End If
            text.AddContent(": ")

            CellaTotalProvisorioValuta = Row.AddCell
            CellaTotalProvisorioValuta.Width = New Siberix.Report.RelativeWidth(15)
            CellaTotalProvisorioValuta.Paddings.Vertical = 1
            CellaTotalProvisorioValuta.Paddings.Horizontal = 1
            CellaTotalProvisorioValuta.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = CellaTotalProvisorioValuta.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style7
            text.AddContent(TestataFattura.Valuta)

            CellaValoreProvvisorio = Row.AddCell
            CellaValoreProvvisorio.Width = New Siberix.Report.RelativeWidth(45)
            CellaValoreProvvisorio.Paddings.Vertical = 1
            CellaValoreProvvisorio.Paddings.Horizontal = 1
            CellaValoreProvvisorio.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = CellaValoreProvvisorio.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style7
            ' Total tax is the header's TotaleImposte, read directly rather than summed from the
            ' VAT block.
            text.AddContent(Decimal.Parse(TestataFattura.TotaleImposte).ToString("N" & NumeroDecimaliValori))

            'Aggiunge i totale ritenute
            If TestataFattura.TotRitenuta <> 0 Then
                ' The withholding row appears only when TotRitenuta is non-zero.
                Row = tableTotale.AddRow
                CellaTotaleProvvisorioDescrizione = Row.AddCell()
                CellaTotaleProvvisorioDescrizione.Width = New Siberix.Report.RelativeWidth(40)
                CellaTotaleProvvisorioDescrizione.Paddings.Vertical = 1
                CellaTotaleProvvisorioDescrizione.Paddings.Horizontal = 1
                CellaTotaleProvvisorioDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = CellaTotaleProvvisorioDescrizione.AddText()
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                text.Style = Style7
                If Language.ContainsKey("germ_totaleritenute") Then
                    text.AddContent(Language("germ_totaleritenute"))
                Else
                    text.AddContent("totaleritenute")
                End If
                text.AddContent(": ")

                CellaTotalProvisorioValuta = Row.AddCell()
                CellaTotalProvisorioValuta.Width = New Siberix.Report.RelativeWidth(15)
                CellaTotalProvisorioValuta.Paddings.Vertical = 1
                CellaTotalProvisorioValuta.Paddings.Horizontal = 1
                CellaTotalProvisorioValuta.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = CellaTotalProvisorioValuta.AddText()
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = Style7
                text.AddContent(TestataFattura.Valuta)

                CellaValoreProvvisorio = Row.AddCell()
                CellaValoreProvvisorio.Width = New Siberix.Report.RelativeWidth(45)
                CellaValoreProvvisorio.Paddings.Vertical = 1
                CellaValoreProvvisorio.Paddings.Horizontal = 1
                CellaValoreProvvisorio.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = CellaValoreProvvisorio.AddText()
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = Style7
                text.AddContent(TestataFattura.TotRitenuta.ToString("N" & NumeroDecimaliValori))
            End If

            ' A row holding a single space separates the partial figures from the bold total.
            Row = tableTotale.AddRow
            Dim cellaVuotaTotale As Siberix.Report.Table.ICell = Row.AddCell()
            text = cellaVuotaTotale.AddText()
            text.Style = Style7
            text.AddContent(" ")

            Row = tableTotale.AddRow
            Dim CellaTotaleDescrizione As Siberix.Report.Table.ICell = Row.AddCell
            CellaTotaleDescrizione.Width = New Siberix.Report.RelativeWidth(40)
            CellaTotaleDescrizione.Paddings.Vertical = 1
            CellaTotaleDescrizione.Paddings.Horizontal = 1
            CellaTotaleDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = CellaTotaleDescrizione.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Style2
            If Language.ContainsKey("totale") Then
                text.AddContent(Language("totale"))
            Else
                text.AddContent("totale")
            End If
            text.AddContent(": ")

            Dim CellaTotalValuta As Siberix.Report.Table.ICell = Row.AddCell
            CellaTotalValuta.Width = New Siberix.Report.RelativeWidth(15)
            CellaTotalValuta.Paddings.Vertical = 1
            CellaTotalValuta.Paddings.Horizontal = 1
            CellaTotalValuta.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = CellaTotalValuta.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style2
            text.AddContent(TestataFattura.Valuta)

            Dim CellaValoreTotale As Siberix.Report.Table.ICell = Row.AddCell
            CellaValoreTotale.Width = New Siberix.Report.RelativeWidth(45)
            CellaValoreTotale.Paddings.Vertical = 1
            CellaValoreTotale.Paddings.Horizontal = 1
            CellaValoreTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = CellaValoreTotale.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = Style2
            ' Total due is Totale + TotaleImposte - vaScontoPag - TotRitenuta: 1000.00 + 220.00 -
            ' 20.00 - 0 gives 1200.00.
            text.AddContent(Decimal.Parse(TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag - TestataFattura.TotRitenuta).ToString("N" & NumeroDecimaliValori))

        Catch ex As Exception
            LayoutIncompleto = True
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

#Region "DowcimentaIvaEImporto"
    ''' <summary>
    ''' Holds a VAT description with its taxable amount and tax for one code; the totals method
    ''' builds one per ElencoImponibili entry.
    ''' </summary>
    Private Structure DescIvaImponibileImposto
        Dim Desc As String
        Dim Imponibile As Decimal
        Dim Imposta As Decimal
    End Structure
#End Region

End Class
