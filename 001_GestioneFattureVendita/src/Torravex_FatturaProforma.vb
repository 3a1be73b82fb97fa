' Turns one stored proforma invoice into a PDF with the Siberix report library and returns the
' file's path in encrypted form. GeneraStampa opens a company connection and a system ODBC
' connection. It loads the header and the original holder, picks an Italian or English label
' dictionary, and hands a new report to PDF. The body is one outer table. A nested table carries
' the repeating data box and column titles, then the lines, notes, composition rows and deposits,
' and the totals rows follow in the outer table. Running totals and a VAT-code map pass by
' reference from line drawing to totals drawing, and each drawing step logs and swallows its own
' exceptions.
Imports PWKernel

''' <summary>
''' Builds the proforma invoice PDF for one invoice key. Language is a shared field reset by each
''' GeneraStampa call from the customer's nation, so two documents generated on one instance at the
''' same time would share it.
''' </summary>
Public Class Torravex_FatturaProforma

#Region "Dichiarazioni"

    ''' <summary>
    ''' Kept for the instance's lifetime and handed to every kernel helper built in the constructor.
    ''' Its DBAziendaString and DBString open the two connections, its Azienda value filters the
    ''' bank lookups, and its Utente value is written with each logged exception. Nothing in the
    ''' class changes it after construction, so one instance always works for the same user and
    ''' company.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper for code lookups, dictionaries, parameter lists, date checks, paths, path
    ''' encryption and logging. Each catch block in the class reports through its LogRecord. When a
    ''' drawing method fails, GeneraStampa still returns a path, so the log is the only trace of
    ''' that failure.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Holds label texts under lowercase keys. Each lookup checks ContainsKey first and falls back
    ''' to fixed text, so a dictionary without a key prints the fallback instead of throwing. Most
    ''' dictionary values are upper-cased before printing, while the fallbacks print exactly as
    ''' written.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Read only when GetDictionary is called, together with the chosen language code and the
    ''' literal "application"; nothing else in the class uses it.
    ''' </summary>
    Private IndirizzoDictionary As String

    ''' <summary>
    ''' Kernel helpers bound to the same login. Their calls in this class receive the open company
    ''' connection explicitly, except PrelevaAnagraficaIndirizzo, which is given only the
    ''' alternative address key.
    ''' </summary>
    Private FunzioniFattureProforma As PWKernel.FunzioniFattureProforma
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniProdotti As PWKernel.FunzioniProdotti

    ''' <summary>
    ''' Decimal places for the "N" standard format. NumeroDecimaliQta serves quantities, pieces and
    ''' parcels, NumeroDecimaliValori serves prices, amounts, weights and composition percentages,
    ''' and NumeroDecimaliSconti serves discounts. With 2 places, 1234.5 prints as 1,234.50 under a
    ''' culture that groups thousands with a comma and uses a point for decimals. The separators
    ''' come from the current culture, not from the dictionary language.
    ''' </summary>
    Private NumeroDecimaliQta As Integer
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliSconti As Integer

    Private ListaParametri As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Only its ASPETTOESTERIOREBENITABELLATO entry is read, in the last totals row. It decides
    ''' whether the goods-appearance codes are decoded through a table or the first field is printed
    ''' as it stands.
    ''' </summary>
    Private ListaParametriPegasoWeb As Generic.Dictionary(Of String, String)


#End Region

#Region "Inizializzazione"

    ''' <summary>
    ''' Stores the login and the decimal places that every "N" format below uses for quantities,
    ''' values and discounts. The two parameter lists are loaded once per instance.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal NumDecQta As Integer, ByVal NumDecValori As Integer, ByVal NumDecSconti As Integer)
        Login = LoginValue
        ' Utility must exist before the two GetParameters calls at the end of the constructor,
        ' which run on it. Moving those calls above this assignment would end the constructor with
        ' a NullReferenceException.
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue

        ' The three helpers are created once here and reused for every invoice generated through
        ' this instance.
        FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Login)
        FunzioniElementi = New FunzioniElementi(Login)
        FunzioniProdotti = New FunzioniProdotti(Login)

        NumeroDecimaliQta = NumDecQta
        NumeroDecimaliValori = NumDecValori
        NumeroDecimaliSconti = NumDecSconti

        ' Both parameter lists are read once, at construction. A parameter changed later is not
        ' seen until a new instance is created.
        ListaParametri = Utility.GetParameters("GestioneFattureVendita", "", True)
        ListaParametriPegasoWeb = Utility.GetParameters("GestionePegasoweb", "CICLOATTIVO", True)
    End Sub

#End Region

#Region "Generazione Stampa"

    ''' <summary>
    ''' Builds the proforma PDF for one invoice key and returns the encrypted path of the published
    ''' file. It returns an empty string only when the header cannot be read, a connection fails or
    ''' publishing throws. Failures inside the drawing methods are logged there and never reach this
    ''' handler, so a partially drawn document is still published and its path returned.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' Both connections are created before the Try so that Finally can inspect their State
        ' whether Open succeeded or threw. Declared inside the Try, they would be out of scope in
        ' Finally.
        Dim DBData As New Data.Odbc.OdbcConnection
        Dim DBSystem As New Data.Odbc.OdbcConnection

        Try
            ' DBData, on the company database, serves the document and registry reads and most
            ' code lookups. DBSystem, on Login.DBString, is passed only to the kernel page header.
            ' The bank lookups take Login.DBString as a string and open nothing through DBSystem.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBSystem.ConnectionString = Login.DBString
            DBSystem.Open()

            ' The header is read before anything is drawn. Later steps, from the file name to the
            ' deposit and due-date queries, all use its fields and its Chiave.
            Dim Testata As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, ChiaveFattura)
            ' A Chiave of zero or below is treated as not found. The message carries the requested
            ' key, so asking for key 57 logs er_RecuperaTestataFatturaProforma_57, no file is
            ' written and the method returns an empty string.
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma_" & ChiaveFattura)

            ' Intestatario is the registry record of IntestatarioOriginale. Besides the dictionary
            ' language, it supplies the main address, the VAT or tax code in the data box, the
            ' composition language and the financial attributes used when due dates have to be
            ' computed.
            Dim Intestatario As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Testata.IntestatarioOriginale)

            ' The dictionary language follows the nation of IntestatarioOriginale, not the billing
            ' customer read in PDF. Nation 0 or 82 gets the "it" dictionary and every other value
            ' gets "en". Language is a field read by every label lookup, so it must be loaded
            ' before PDF runs.
            If Intestatario.Nazione = 0 OrElse Intestatario.Nazione = 82 Then
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            End If

            ' The name is built from the raw number and the stored date string, so generating the
            ' same invoice again writes to the same path in the temporary folder.
            Dim NomeFile As String = "FATPRO_" & Testata.NumeroFattura & "_" & Testata.DataFattura & ".pdf"
            ' CreatePath's result is joined to the name with no separator added here. Invoice
            ' number 45 gives a name that starts with FATPRO_45_, continues with the stored date
            ' string and ends in .pdf.
            Dim PathFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathTemporanei, "GENERIC") & NomeFile

            ' A fresh report is made on each call, and PDF adds one section to it, so one call
            ' yields one section whose page count follows from the content.
            Dim Report As New Siberix.Report.Report
            PDF(DBData, DBSystem, Report, Testata, Intestatario)
            ' Publish writes the finished report to PathFile. An exception from it falls to the
            ' catch below, and the method returns an empty string even though the layout is
            ' complete.
            Report.Publish(PathFile, Siberix.Report.FileFormat.PDF)

            ' Closes the connections on the success path before the encrypted path is returned;
            ' Finally checks their state again so they are also closed after an exception.
            DBData.Close()
            DBSystem.Close()

            Return Utility.CryptData(PathFile)
        Catch ex As Exception
            ' The log entry records the user from the login. From outside, a header that was not
            ' found, a connection failure and a publish failure all look the same: an empty
            ' string.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
            If DBSystem.State <> Data.ConnectionState.Closed Then DBSystem.Close()
        End Try
    End Function

#End Region

#Region "Corpo della stampa"

#Region "Generale"

    ''' <summary>
    ''' Lays out a single A4 portrait section: the page header from the kernel report, the page
    ''' footer with numbering, then the body container. Any exception is logged and swallowed here,
    ''' so GeneraStampa still publishes whatever was added before the failure.
    ''' </summary>
    Private Sub PDF(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBsys As Data.Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        Try
            'Creaione della sezione
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            ' Page size and orientation are set on the section itself, so each page of the
            ' document is A4 portrait, including the overflow pages of the line table.
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Vertical

            'Preleva l'intestatario dalla testata della fattura, oppure se non presente quello di destinazione collegato
            Dim IntestatarioTestata As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.AnagraficaCollegata, False, True, False, False, False)
            ' A blank code throws to this method's own handler. No header, page footer or body is
            ' drawn, yet the section already exists, so GeneraStampa still publishes a blank A4
            ' page and returns its path.
            If IntestatarioTestata.Codice.Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            'Creazione dell'Header
            Dim IndirizzoStampa As String = ""
            ' Both strings start empty. When the holder has no addresses and no alternative
            ' address is set, the page header receives an empty address text.
            Dim ProvinciaStampa As String = ""

            Dim DefaultIndirizzo As New FunzioniElementi.AnagraficaIndirizzo
            Dim IndirizzoPrincipale As String = ""
            ' The first entry of Indirizzi counts as the main address. With no addresses
            ' IndirizzoPrincipale stays blank and DefaultIndirizzo stays a new empty instance, so
            ' that instance's Provincia is what reaches the header.
            If Not Intestatario.Indirizzi Is Nothing AndAlso Intestatario.Indirizzi IsNot DBNull.Value AndAlso Intestatario.Indirizzi.Count > 0 Then
                DefaultIndirizzo = Intestatario.Indirizzi.Item(0)
                ' After the company name the main address text has three more lines: street and
                ' civic number joined by a comma, then postcode and locality with a trailing
                ' space, then the nation description. Street X with number 5 produces the line "X,
                ' 5".
                IndirizzoPrincipale = Intestatario.RagioneSociale & Environment.NewLine & DefaultIndirizzo.Via & ", " & DefaultIndirizzo.Civico
                IndirizzoPrincipale &= Environment.NewLine & DefaultIndirizzo.CAP & " " & DefaultIndirizzo.Localita & " "
                ' The nation is stored as a code and resolved to its DESCRIZIONE from an_nazioni.
                ' Appending an empty string turns a Nothing result into an empty line rather than
                ' a null.
                IndirizzoPrincipale &= Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", DefaultIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False) & "").ToString
            End If

            ' The alternative address is used only when the field is not blank and its numeric
            ' value is above zero; otherwise the main address and its province are printed. In
            ' both cases the name line comes from RagioneSociale of IntestatarioOriginale.
            If (TestataFattura.IndirizzoAlternativo & "").Trim <> "" AndAlso CDbl(TestataFattura.IndirizzoAlternativo) > 0 Then
                ' The alternative address is fetched by its stored key string alone. The CDbl test
                ' in the condition throws on text that is not numeric, and that throw lands in
                ' this method's catch before the page header is drawn.
                Dim IndirizzoAlternativo As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoAlternativo)
                IndirizzoStampa = Intestatario.RagioneSociale & Environment.NewLine & IndirizzoAlternativo.Via & ", " & IndirizzoAlternativo.Civico
                IndirizzoStampa &= Environment.NewLine & IndirizzoAlternativo.CAP & " " & IndirizzoAlternativo.Localita & " "
                IndirizzoStampa &= Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoAlternativo.Nazione, "CODICE", "DESCRIZIONE", False) & "").ToString
                ' In this branch the province also comes from the alternative address, so the
                ' printed province and the printed address describe the same record.
                ProvinciaStampa = IndirizzoAlternativo.Provincia
            Else
                IndirizzoStampa = IndirizzoPrincipale
                ProvinciaStampa = DefaultIndirizzo.Provincia
            End If

            ' A separate kernel Report object draws the page header into this section using the
            ' system connection and the current dictionary. It receives the billing customer
            ' record and the original holder record separately, plus the address text and province
            ' prepared above.
            Dim ReportPDFPrincipale As New PWKernel.Report(Login)
            ReportPDFPrincipale.Torravex_Header_V(Section, DBsys, Language, IntestatarioTestata, Intestatario, IndirizzoStampa, ProvinciaStampa)

            'Creazione del Footer
            PDF_Footer(Section)

            'Creazione del Body
            Dim ContainerDati As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            ' The body receives the original holder rather than the billing customer. The VAT or
            ' tax code in the data box and the composition language therefore follow
            ' IntestatarioOriginale.
            PDF_Body(DBData, ContainerDati, TestataFattura, Intestatario)

            Dim ReportPDF As New PWKernel.Report(Login)
            ' This runs even when the body failed, because PDF_Body and the methods it calls catch
            ' their own exceptions. Only a failure earlier in this Try, or in creating this
            ' object, skips the kernel footer.
            ReportPDF.Torravex_Footer_V(Section)

        Catch ex As Exception
            ' A throw from the address lookups or from Torravex_Header_V also skips PDF_Footer,
            ' the body and the kernel footer, since they all follow in this Try. The section keeps
            ' whatever was added to it before the throw.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#Region "Footer"

    ''' <summary>
    ''' Adds the repeating page footer. Its table is 575 points wide and only its top border shows;
    ''' the section numbering prints 9 points below it.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            ' Arial 8 in black, used only by the page numbering text.
            Dim StyleValori As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim FooterPagine As Siberix.Report.Section.IFooter = Section.AddFooter
            FooterPagine.Repeat = True
            FooterPagine.Height = 20
            Dim TablePagina As Siberix.Report.Table.ITable = FooterPagine.AddTable(10, 0)
            TablePagina.Width = New Siberix.Report.FixedWidth(575)
            TablePagina.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Dim NumeroPagina As New Siberix.Report.Section.PageNumbering
            ' {0} is the current page and {1} the total; the template is fixed Italian and does
            ' not follow Language.
            NumeroPagina.Template = "Pagina {0} di {1}"
            NumeroPagina.Style = StyleValori
            NumeroPagina.OffsetY = 9
            ' Continue = False restarts the count for this section, and SkipFirst = False prints
            ' it on page 1 as well. With one section, numbering runs from 1 to the last page.
            NumeroPagina.Continue = False
            NumeroPagina.SkipFirst = False
            Section.PageNumbering = NumeroPagina
        Catch ex As Exception
            ' A failure here is logged and PDF goes on to the body, so the document can come out
            ' with no page numbering or footer rule.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Body"

    ''' <summary>
    ''' Order matters here. PDF_Body_Dati fills TotaleMerce, TotaleAValore, TotaleSconti, NCapi and
    ''' the VAT map while it draws the lines, and PDF_Body_TabellaFooter reads them afterwards.
    ''' Swapping the two calls would print empty totals and an empty VAT summary.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As Data.Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        Try
            Dim TablePrincipale As Siberix.Report.Table.ITable
            ' All later parts of the body are added to this one table: the row that holds the data
            ' box and lines, then the totals rows. Its spacings therefore apply around all of that
            ' content.
            TablePrincipale = Container.AddTable
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TablePrincipale.Spacings.Top = 5
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Right = 20
            '******************************************************************************************************************
            Dim ListaImponibili As New Hashtable
            ' The four totals start at zero each time a body is built, so nothing carries over
            ' between invoices generated by the same instance.
            Dim TotaleMerce As Decimal = 0
            Dim TotaleAValore As Decimal = 0
            Dim TotaleSconti As Decimal = 0
            Dim NCapi As Integer = 0
            PDF_Body_Dati(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario, TotaleMerce, TotaleAValore, TotaleSconti, NCapi)
            '**************************************************************************************************************
            PDF_Body_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario, TotaleMerce, TotaleAValore, TotaleSconti, NCapi)
        Catch ex As Exception
            ' Both callees catch their own exceptions, so this handler only sees failures from
            ' creating the outer table or setting its width and spacings.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#Region "Dati Testata"
    ''' <summary>
    ''' Wraps the document data box and the line table in one nested table. The data box is that
    ''' table's header, so it repeats on every page the lines run over.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As Data.Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef TotaleMerce As Decimal, ByRef TotaleAValore As Decimal, ByRef TotaleSconti As Decimal, ByRef NCapi As Integer)
        Try
            Dim TableContainerDatiGenerali As Siberix.Report.Table.IRow
            ' Only one row is added to the outer table here. The totals rows that
            ' PDF_Body_TabellaFooter adds later come after it in the same outer table.
            TableContainerDatiGenerali = TablePrincipale.AddRow

            Dim CellContainer As Siberix.Report.Table.ICell = TableContainerDatiGenerali.AddCell
            Dim ContainerDatiGenerali As Siberix.Report.Table.ITable = CellContainer.AddTable
            ContainerDatiGenerali.Spacings.All = 0

            ' The two calls fill different parts of the nested table: the first fills its header,
            ' the second adds its only body row. The totals filled by the second reach PDF_Body
            ' through the ByRef parameters passed straight through.
            PDF_Body_Dati_Intestazione(DBData, ContainerDatiGenerali, TestataFattura, Intestatario)
            PDF_Body_Dati_RigheDoc(DBData, ContainerDatiGenerali, TestataFattura, ListaImponibili, Intestatario, TotaleMerce, TotaleAValore, TotaleSconti, NCapi)

        Catch ex As Exception
            ' A failure here is logged. The totals keep whatever the line drawing added before it,
            ' and PDF_Body still draws the footer from them.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the bordered document data box in three pairs of rows. The first pair holds type,
    ''' customer code, VAT/tax code, number and date; the second holds payment, shipping and
    ''' discount; the third holds bank and transport reason. Each label row and its value row must
    ''' use the same relative widths (40/10/25/15/10, 60/30/10 and 70/30), or the vertical borders
    ''' will not line up.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As Data.Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        Try

            Dim StyleIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleDati As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleDatiTestata As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleDatiTestataCorpo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' StyleLingue (5 points) is used for every label row, StyleDatiTestata (8 bold) for
            ' the document type, number and date, and StyleDatiTestataCorpo (8 regular) for the
            ' other values in the box.
            Dim StyleLingue As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Header of the nested table, repeated on each page the table spans.
            Header.Repeat = True

            ' This one header cell stacks two nested tables, first a small spacer and then the
            ' bordered box, so the gap and the box repeat together each time the header repeats.
            Dim CellHeader As Siberix.Report.Table.ICell = Header.AddCell

            Dim CausaleFattura As String
            ' TIPOCAUSALE decides the wording of the box. "N" switches the date label and the
            ' document type to credit-note texts; any other value, including a blank one, prints
            ' the proforma texts.
            CausaleFattura = (Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True) & "")

            ' This first nested table holds only an empty cell with 5 points of top padding, which
            ' leaves a gap above the bordered box. The variable is then reused for the box itself.
            Dim TableContainer As Siberix.Report.Table.ITable = CellHeader.AddTable

            Dim RigaContainer As Siberix.Report.Table.IRow = TableContainer.AddRow
            Dim ContainerDatiDocLeft As Siberix.Report.Table.ICell = RigaContainer.AddCell
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(100)

            Dim TableCont As Siberix.Report.Table.ITable = ContainerDatiDocLeft.AddTable
            Dim RigaCont As Siberix.Report.Table.IRow = TableCont.AddRow
            Dim LeftCont As Siberix.Report.Table.ICell = RigaCont.AddCell
            LeftCont.Width = New Siberix.Report.RelativeWidth(100)
            LeftCont.Paddings.Top = 5
            LeftCont.Paddings.Left = 3

            '--------------------------------------------------------------------
            'DATI FATTURA
            '--------------------------------------------------------------------
            TableContainer = CellHeader.AddTable
            ' The outer border of the box comes from this table. The cells inside add only right
            ' and bottom borders, and the last column has no right border, so no edge is drawn
            ' twice.
            TableContainer.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            'Riga Controparte - Luogo di Consegna
            RigaContainer = TableContainer.AddRow
            'Tipo Documento
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(40)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Dim TestoLeft As Siberix.Report.Text.IText = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleLingue
            ' Lookup pattern used for the labels: when the key exists, its value is upper-cased,
            ' so a dictionary text "Tipo documento" prints TIPO DOCUMENTO. When the key is
            ' missing, the fixed upper-case text is printed instead.
            If Language.ContainsKey("tipodocumento") Then
                TestoLeft.AddContent(Language("tipodocumento").ToUpper)
            Else
                TestoLeft.AddContent("TIPO DOCUMENTO")
            End If

            'Codice Cliente
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(10)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleLingue
            If Language.ContainsKey("codcli") Then
                TestoLeft.AddContent(Language("codcli").ToUpper)
            Else
                TestoLeft.AddContent("COD CLI")
            End If

            'Partita Iva/Codice fiscale
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(25)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleLingue
            If Language.ContainsKey("partitaivacodicefiscale") Then
                TestoLeft.AddContent(Language("partitaivacodicefiscale").ToUpper)
            Else
                TestoLeft.AddContent("PARTITA IVA/CODICE FISCALE")
            End If

            'Numero Documento
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(15)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleLingue
            If Language.ContainsKey("ndocumento") Then
                TestoLeft.AddContent(Language("ndocumento").ToUpper)
            Else
                TestoLeft.AddContent("N. DOCUMENTO")
            End If

            'Data Documento
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ' The last label cell has no right border, because the table's own border closes the
            ' box on that side.
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(10)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleLingue

            If CausaleFattura = "N" Then
                If Language.ContainsKey("htpdoc_datanota") Then
                    TestoLeft.AddContent(Language("htpdoc_datanota").ToUpper)
                Else
                    TestoLeft.AddContent("DATA NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_datafattura") Then
                    TestoLeft.AddContent(Language("htpdoc_datafattura").ToUpper)
                Else
                    TestoLeft.AddContent("DATA FATTURA")
                End If
            End If

            'Riga Dati 
            RigaContainer = TableContainer.AddRow
            'Tipo Documento
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(40)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Value cells carry a bottom border and label cells do not. Each label and the value
            ' under it therefore read as one field, and a horizontal line separates one pair of
            ' rows from the next.
            ContainerDatiDocLeft.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleDatiTestata
            If CausaleFattura = "N" Then
                ' This text is not looked up in Language, so it prints in Italian for every
                ' customer.
                TestoLeft.AddContent("NOTA ACCREDITO")
            Else
                If Language.ContainsKey("zambdoc_fatturaproforma") Then
                    TestoLeft.AddContent(Language("zambdoc_fatturaproforma").ToUpper)
                Else
                    TestoLeft.AddContent("FATTURA PROFORMA / PROFORMA INVOICE")
                End If
            End If

            'Codice Cliente
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(10)
            ContainerDatiDocLeft.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleDatiTestataCorpo
            ' The customer code printed is IntestatarioOriginale, the same holder whose nation
            ' chose the dictionary. A blank code prints a single space, so the cell keeps a line
            ' of height.
            If (TestataFattura.IntestatarioOriginale & "").Trim <> "" Then
                TestoLeft.AddContent(TestataFattura.IntestatarioOriginale)
            Else
                TestoLeft.AddContent(" ")
            End If

            'Partita Iva/CodiceFiscale
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(25)
            ContainerDatiDocLeft.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleDatiTestataCorpo

            ' Prints the VAT number when present, otherwise the tax code, otherwise empty content
            ' so the cell still takes its place in the row.
            If (Intestatario.PartitaIVA & "").Trim <> "" Then
                TestoLeft.AddContent(Intestatario.PartitaIVA)
            ElseIf (Intestatario.CodiceFiscale & "").Trim <> "" Then
                TestoLeft.AddContent(Intestatario.CodiceFiscale)
            Else
                TestoLeft.AddContent("")
            End If


            'Numero Documento
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(15)
            ContainerDatiDocLeft.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            ' The number is right-aligned. When it is blank, nothing is added and the cell's
            ' height comes from its neighbours in the row.
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoLeft.Style = StyleDatiTestata
            If (TestataFattura.NumeroFattura & "").Trim <> "" Then
                TestoLeft.AddContent(TestataFattura.NumeroFattura)
            End If

            'Data Documento
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(10)
            ContainerDatiDocLeft.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleDatiTestata
            ' DataFattura is stored as a yyyyMMdd string, and an invalid value prints a blank
            ' instead of throwing. The "/" in the output pattern is replaced by the current
            ' culture's date separator.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                TestoLeft.AddContent(DateTime.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                TestoLeft.AddContent(" ")
            End If

            'Riga Controparte - Luogo di Consegna
            RigaContainer = TableContainer.AddRow
            'Tipo Documento
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ' The second pair of rows switches to 60/30/10, so its vertical lines do not have to
            ' line up with the first pair's.
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(60)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleLingue
            If Language.ContainsKey("condizionidipagamento") Then
                TestoLeft.AddContent(Language("condizionidipagamento").ToUpper)
            Else
                TestoLeft.AddContent("CONDIZIONI DI PAGAMENTO")
            End If

            'Mezzo di Trasporto
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(30)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleLingue
            If Language.ContainsKey("spedizione") Then
                TestoLeft.AddContent(Language("spedizione").ToUpper)
            Else
                TestoLeft.AddContent("SPEDIZIONE")
            End If

            'Sconto
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(10)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleLingue
            If Language.ContainsKey("sconto") Then
                TestoLeft.AddContent(Language("sconto").ToUpper)
            Else
                TestoLeft.AddContent("SCONTO")
            End If

            'Riga Dati 
            RigaContainer = TableContainer.AddRow
            'Tipo Documento
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(60)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatiDocLeft.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleDatiTestataCorpo
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                ' A blank code prints a single space so the value row keeps its height.
                TestoLeft.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "").ToString)
            Else
                TestoLeft.AddContent(" ")
            End If

            'Mezzo di Trasporto
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(30)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatiDocLeft.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleDatiTestataCorpo
            If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                ' The shipping mode code is resolved to its description from an_modsped. Appending
                ' an empty string turns a Nothing result into empty text.
                TestoLeft.AddContent((Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True) & "").ToString)
            Else
                TestoLeft.AddContent(" ")
            End If

            'Sconto
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(10)
            ContainerDatiDocLeft.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoLeft.Style = StyleDatiTestataCorpo
            ' The payment discount prints only when its value is above zero, formatted with the
            ' discount decimals. At zero the cell gets no content at all, unlike the neighbouring
            ' value cells, which print a space.
            If (TestataFattura.ScontoPagamento & "").Trim > 0 Then TestoLeft.AddContent(TestataFattura.ScontoPagamento.ToString("N" & NumeroDecimaliSconti))

            'Riga Sotto INtestazione
            RigaContainer = TableContainer.AddRow
            'Destinazione
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ' The third pair uses 70/30: bank details on the left, transport reason on the right.
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(70)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleLingue
            If Language.ContainsKey("bancadiappoggio") Then
                TestoLeft.AddContent(Language("bancadiappoggio").ToUpper)
            Else
                TestoLeft.AddContent("BANCA DI APPOGGIO")
            End If

            'Data Trasporto
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(30)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleLingue
            If Language.ContainsKey("causaletrasporto") Then
                TestoLeft.AddContent(Language("causaletrasporto").ToUpper)
            Else
                TestoLeft.AddContent("CAUSALE DI TRASPORTO")
            End If

            'Riga Dati Sotto Intestazione
            RigaContainer = TableContainer.AddRow
            'Destinazione
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(70)
            ContainerDatiDocLeft.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleDatiTestataCorpo
            ' Bank data is read from the system database (Login.DBString), not the company one, so
            ' the lookup is restricted by CODICEAZIENDA to the logged-in company. IBAN and bank
            ' name are two separate lookups written on the same line, separated by padding spaces.
            If (TestataFattura.BancaAppoggio & "").Trim <> "" Then
                Dim Clausola As New Specialized.StringCollection
                ' One condition collection serves both bank lookups below. The company code is
                ' placed between single quotes, so it is compared as text.
                Clausola.Add("CODICEAZIENDA='" & Login.Azienda & "'")
                TestoLeft.AddContent("IBAN : " & (Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "IBAN", , Clausola) & "").ToString)
                TestoLeft.AddContent("               BANCA: " & (Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "DESCRIZIONE", , Clausola) & "").ToString)
            Else
                TestoLeft.AddContent(" ")
            End If

            'Data Trasporto
            ContainerDatiDocLeft = RigaContainer.AddCell
            ContainerDatiDocLeft.Paddings.Vertical = 2
            ContainerDatiDocLeft.Paddings.Horizontal = 3
            ContainerDatiDocLeft.Width = New Siberix.Report.RelativeWidth(30)

            TestoLeft = ContainerDatiDocLeft.AddText
            TestoLeft.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoLeft.Style = StyleDatiTestataCorpo
            If (TestataFattura.Causale & "").Trim <> "" Then
                ' This reads the same an_causaliven record as the TIPOCAUSALE lookup that chose
                ' the box wording, this time its DESCRIZIONE. One causale code therefore drives
                ' both the document-type text and this cell.
                TestoLeft.AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True) & "").ToString)
            Else
                TestoLeft.AddContent(" ")
            End If
        Catch ex As Exception
            ' A failure here leaves the box partly drawn. The line area is still built, because
            ' PDF_Body_Dati calls it separately afterwards.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "DatiTestata"

#Region "SezioniDescrizioneDatiDocQualif"
    ''' <summary>
    ''' Builds the lines area in four steps: repeating column titles, the line rows, the page-break
    ''' divider, and a closing row whose bottom borders close every column.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As Data.Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef TotaleMerce As Decimal, ByRef TotaleAValore As Decimal, ByRef TotaleSconti As Decimal, ByRef NCapi As Integer)
        Try
            Dim TableContainerDatiRigaDoc As Siberix.Report.Table.IRow
            ' This adds the nested table's only body row, so the line table built inside it
            ' follows the data box header.
            TableContainerDatiRigaDoc = TablePrincipale.AddRow

            Dim CellContainer As Siberix.Report.Table.ICell = TableContainerDatiRigaDoc.AddCell
            Dim ContainerDatiRigaDoc As Siberix.Report.Table.ITable = CellContainer.AddTable
            ' The line table gets vertical spacing of 3 and a top rule. Its header, line rows,
            ' divider and closing row are all added to this same table.
            ContainerDatiRigaDoc.Spacings.Vertical = 3
            ContainerDatiRigaDoc.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            ' The column titles become this table's repeating header before any data row is added.
            PDF_Body_Dati_RigheDoc_Header(ContainerDatiRigaDoc)

            'Dati
            PDF_Body_DatiDoc_RigheDoc_Dati(DBData, ContainerDatiRigaDoc, TestataFattura, ListaImponibili, Intestatario, TotaleMerce, TotaleAValore, TotaleSconti, NCapi)

            'Divider
            PDF_Body_Divider(ContainerDatiRigaDoc)

            'Lineette Footer sotto alle description
            TableContainerDatiRigaDoc = ContainerDatiRigaDoc.AddRow
            ' The closing row has empty cells with the line-table widths (15/35/10/10/15/10/5), so
            ' each vertical line ends on a bottom border.
            Dim CellaTratteggiata As Siberix.Report.Table.ICell = TableContainerDatiRigaDoc.AddCell
            Dim TratteggioGroup As Siberix.Report.IGroup = CellaTratteggiata.AddGroup
            Dim StretchLeft As Siberix.Report.IStretcher = TratteggioGroup.AddStretcher
            StretchLeft.Clearance = 200

            CellaTratteggiata.Width = New Siberix.Report.RelativeWidth(15)
            ' Only the first closing cell carries a left border, which forms the table's left
            ' edge. The others draw only right and bottom borders, matching the line rows above
            ' them.
            CellaTratteggiata.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Paddings.Top = 5
            CellaTratteggiata.Paddings.Horizontal = 3
            CellaTratteggiata.Alignment.Vertical = Siberix.Report.Alignment.Middle

            CellaTratteggiata = TableContainerDatiRigaDoc.AddCell
            CellaTratteggiata.Width = New Siberix.Report.RelativeWidth(35)
            CellaTratteggiata.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Paddings.Top = 5
            CellaTratteggiata.Paddings.Horizontal = 3
            CellaTratteggiata.Alignment.Vertical = Siberix.Report.Alignment.Middle

            CellaTratteggiata = TableContainerDatiRigaDoc.AddCell
            CellaTratteggiata.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Width = New Siberix.Report.RelativeWidth(10)
            CellaTratteggiata.Paddings.Top = 5
            CellaTratteggiata.Paddings.Horizontal = 3
            CellaTratteggiata.Alignment.Vertical = Siberix.Report.Alignment.Middle

            CellaTratteggiata = TableContainerDatiRigaDoc.AddCell
            CellaTratteggiata.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Width = New Siberix.Report.RelativeWidth(10)
            CellaTratteggiata.Paddings.Top = 5
            CellaTratteggiata.Paddings.Horizontal = 3
            CellaTratteggiata.Alignment.Vertical = Siberix.Report.Alignment.Middle

            CellaTratteggiata = TableContainerDatiRigaDoc.AddCell
            CellaTratteggiata.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Width = New Siberix.Report.RelativeWidth(15)
            CellaTratteggiata.Paddings.Top = 5
            CellaTratteggiata.Paddings.Horizontal = 3
            CellaTratteggiata.Alignment.Vertical = Siberix.Report.Alignment.Middle

            CellaTratteggiata = TableContainerDatiRigaDoc.AddCell
            CellaTratteggiata.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Width = New Siberix.Report.RelativeWidth(10)
            CellaTratteggiata.Paddings.Top = 5
            CellaTratteggiata.Paddings.Horizontal = 3
            CellaTratteggiata.Alignment.Vertical = Siberix.Report.Alignment.Middle

            CellaTratteggiata = TableContainerDatiRigaDoc.AddCell
            CellaTratteggiata.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTratteggiata.Width = New Siberix.Report.RelativeWidth(5)
            CellaTratteggiata.Paddings.Top = 5
            CellaTratteggiata.Paddings.Horizontal = 3
            CellaTratteggiata.Alignment.Vertical = Siberix.Report.Alignment.Middle
        Catch ex As Exception
            ' Line drawing, titles and divider each catch their own exceptions. A throw reaching
            ' here therefore concerns only the table set-up or the closing row, and the totals
            ' keep what was accumulated.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Column titles of the line table, repeated on each page. The widths 15/35/10/10/15/10/5 add
    ''' up to 100, and every row added to this table repeats them so the borders align. That
    ''' includes note, composition and closing rows.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim StyleIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Bgcolor As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(242, 242, 242))

            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            Header.Repeat = True

            Dim CellHeader As Siberix.Report.Table.ICell = Header.AddCell
            Dim TableContainerHeader As Siberix.Report.Table.ITable = CellHeader.AddTable
            TableContainerHeader.Spacings.Top = 2

            Dim RigaContainerHeader As Siberix.Report.Table.IRow = TableContainerHeader.AddRow

            'Articolo
            Dim ContainerDatidocRigheQualif As Siberix.Report.Table.ICell = RigaContainerHeader.AddCell
            ContainerDatidocRigheQualif.Width = New Siberix.Report.RelativeWidth(15)
            ' The first title cell has all four borders. Each following cell omits its left
            ' border, because its neighbour's right border already draws that line.
            ContainerDatidocRigheQualif.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Paddings.Vertical = 3
            ContainerDatidocRigheQualif.Paddings.Horizontal = 3
            ContainerDatidocRigheQualif.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim NomeColonnaIntesazione As Siberix.Report.Text.IText = ContainerDatidocRigheQualif.AddText
            NomeColonnaIntesazione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            NomeColonnaIntesazione.Style = StyleIntestazione
            If Language.ContainsKey("htpdoc_articolo") Then
                NomeColonnaIntesazione.AddContent(Language("htpdoc_articolo").ToUpper)
            Else
                ' Fallback titles are lower-case and print as written, while dictionary titles are
                ' upper-cased. A missing key therefore makes that one title stand out in lower
                ' case.
                NomeColonnaIntesazione.AddContent("articolo")
            End If

            'Descrizione
            ContainerDatidocRigheQualif = RigaContainerHeader.AddCell
            ContainerDatidocRigheQualif.Width = New Siberix.Report.RelativeWidth(35)
            ContainerDatidocRigheQualif.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Paddings.Vertical = 3
            ContainerDatidocRigheQualif.Paddings.Horizontal = 3
            ContainerDatidocRigheQualif.Alignment.Vertical = Siberix.Report.Alignment.Middle

            NomeColonnaIntesazione = ContainerDatidocRigheQualif.AddText
            NomeColonnaIntesazione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            NomeColonnaIntesazione.Style = StyleIntestazione
            If Language.ContainsKey("descrizione") Then
                NomeColonnaIntesazione.AddContent(Language("descrizione").ToUpper)
            Else
                NomeColonnaIntesazione.AddContent("descrizione")
            End If

            'Qta
            ContainerDatidocRigheQualif = RigaContainerHeader.AddCell
            ContainerDatidocRigheQualif.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Width = New Siberix.Report.RelativeWidth(10)
            ContainerDatidocRigheQualif.Paddings.Vertical = 3
            ContainerDatidocRigheQualif.Paddings.Horizontal = 3
            ContainerDatidocRigheQualif.Alignment.Vertical = Siberix.Report.Alignment.Middle

            NomeColonnaIntesazione = ContainerDatidocRigheQualif.AddText
            ' The titles from quantity onward are centred, while the article and description
            ' titles are left-aligned, like their data.
            NomeColonnaIntesazione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            NomeColonnaIntesazione.Style = StyleIntestazione
            If Language.ContainsKey("htpdoc_quantita") Then
                NomeColonnaIntesazione.AddContent(Language("htpdoc_quantita").ToUpper)
            Else
                NomeColonnaIntesazione.AddContent("quantità")
            End If

            'Prezzo
            ContainerDatidocRigheQualif = RigaContainerHeader.AddCell
            ContainerDatidocRigheQualif.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Width = New Siberix.Report.RelativeWidth(10)
            ContainerDatidocRigheQualif.Paddings.Vertical = 3
            ContainerDatidocRigheQualif.Paddings.Horizontal = 3
            ContainerDatidocRigheQualif.Alignment.Vertical = Siberix.Report.Alignment.Middle

            NomeColonnaIntesazione = ContainerDatidocRigheQualif.AddText
            NomeColonnaIntesazione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            NomeColonnaIntesazione.Style = StyleIntestazione
            If Language.ContainsKey("prezzo") Then
                NomeColonnaIntesazione.AddContent(Language("prezzo").ToUpper)
            Else
                NomeColonnaIntesazione.AddContent("prezzo")
            End If

            'Sconto
            ContainerDatidocRigheQualif = RigaContainerHeader.AddCell
            ContainerDatidocRigheQualif.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Width = New Siberix.Report.RelativeWidth(15)
            ContainerDatidocRigheQualif.Paddings.Vertical = 3
            ContainerDatidocRigheQualif.Paddings.Horizontal = 3
            ContainerDatidocRigheQualif.Alignment.Vertical = Siberix.Report.Alignment.Middle

            NomeColonnaIntesazione = ContainerDatidocRigheQualif.AddText
            NomeColonnaIntesazione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            NomeColonnaIntesazione.Style = StyleIntestazione
            If Language.ContainsKey("sconto") Then
                NomeColonnaIntesazione.AddContent(Language("sconto").ToUpper)
            Else
                NomeColonnaIntesazione.AddContent("sconto")
            End If

            'Importo
            ContainerDatidocRigheQualif = RigaContainerHeader.AddCell
            ContainerDatidocRigheQualif.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Width = New Siberix.Report.RelativeWidth(10)
            ContainerDatidocRigheQualif.Paddings.Vertical = 3
            ContainerDatidocRigheQualif.Paddings.Horizontal = 3
            ContainerDatidocRigheQualif.Alignment.Vertical = Siberix.Report.Alignment.Middle

            NomeColonnaIntesazione = ContainerDatidocRigheQualif.AddText
            NomeColonnaIntesazione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            NomeColonnaIntesazione.Style = StyleIntestazione
            If Language.ContainsKey("importo") Then
                NomeColonnaIntesazione.AddContent(Language("importo").ToUpper)
            Else
                NomeColonnaIntesazione.AddContent("importo")
            End If

            'Iva
            ContainerDatidocRigheQualif = RigaContainerHeader.AddCell
            ContainerDatidocRigheQualif.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatidocRigheQualif.Width = New Siberix.Report.RelativeWidth(5)
            ContainerDatidocRigheQualif.Paddings.Vertical = 3
            ContainerDatidocRigheQualif.Paddings.Horizontal = 3
            ContainerDatidocRigheQualif.Alignment.Vertical = Siberix.Report.Alignment.Middle

            NomeColonnaIntesazione = ContainerDatidocRigheQualif.AddText
            NomeColonnaIntesazione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            NomeColonnaIntesazione.Style = StyleIntestazione
            If Language.ContainsKey("iva") Then
                NomeColonnaIntesazione.AddContent(Language("iva").ToUpper)
            Else
                NomeColonnaIntesazione.AddContent("iva")
            End If

            Header.Repeat = True
        Catch ex As Exception
            ' A failure here leaves the line table with an incomplete title row. Rows are still
            ' added afterwards by the caller.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one full-width italic row: a reference label, a colon and, when present, the line's
    ''' reference text and date. With Riferimenti ORD 12 and a valid DataRiferimenti, the row reads
    ''' the label, ": ORD 12", two spaces, then "del" and the date as dd/MM/yyyy. A blank reference
    ''' leaves only the label and colon. The fallback label "Riferimenti" is not upper-cased.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureProforma.RigaFatturaProforma)
        Try
            Dim StyleDatiDettaglio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            Dim TableRowDescriptions As Siberix.Report.Table.IRow = Table.AddRow
            Dim CellDescriptions As Siberix.Report.Table.ICell = TableRowDescriptions.AddCell

            ' One cell at 100 percent spans all seven columns. Its left and right borders continue
            ' the outer edges of the line table.
            CellDescriptions.Width = New Siberix.Report.RelativeWidth(100)
            CellDescriptions.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescriptions.Paddings.Top = 8
            CellDescriptions.Paddings.Bottom = 3
            CellDescriptions.Paddings.Horizontal = 3
            CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim DescrizioneProdotto As Siberix.Report.Text.IText = CellDescriptions.AddText
            DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            DescrizioneProdotto.Style = StyleDatiDettaglio

            Dim Riferimento As String = ""
            If Language.ContainsKey("htpdoc_riferimenti") Then
                Riferimento = Language("htpdoc_riferimenti").ToUpper
            Else
                Riferimento = "Riferimenti"
            End If
            Riferimento &= ": "

            If (RigaFattura.Riferimenti & "").Trim <> "" Then
                Riferimento &= RigaFattura.Riferimenti
                Riferimento &= " "
                ' The date is added only when Utility.IsDate accepts it, and is then parsed as
                ' yyyyMMdd. Because " del " follows the space already appended, two spaces stand
                ' before "del".
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then Riferimento &= " del " & DateTime.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            DescrizioneProdotto.AddContent(Riferimento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the notes whose POSIZIONE matches Posizione and whose FATTURA flag reads "true" in
    ''' any letter case. Posizione must be passed upper case, because it is compared with the
    ''' upper-cased field. Each note fills the description column and leaves the other six cells
    ''' empty, so the column borders stay continuous.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Note(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ListaNote As ArrayList, ByVal Posizione As String) 'PosizioneCommento: TESTATA, DOCUMENTO, RIGA, FONDO
        Try
            Dim StyleDatiGenerali As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' Primo marks the first printed FONDO note within one call. It starts as True on each
            ' call, so the large top padding is applied once per call.
            Dim Primo As Boolean = True
            For Each Item As PWKernel.FunzioniCommenti.Nota In ListaNote
                ' Both flags go through an empty-string append, so a Nothing value becomes empty
                ' and the note is skipped. Both sides are trimmed, which lets " fondo " match
                ' FONDO.
                If ((Item.CampiCodice("POSIZIONE") & "").ToString.Trim.ToUpper = Posizione) AndAlso ((Item.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true") Then
                    Dim TableRowDescriptions As Siberix.Report.Table.IRow = Table.AddRow
                    Dim CellDescriptions As Siberix.Report.Table.ICell = TableRowDescriptions.AddCell

                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(15)
                    CellDescriptions.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(35)
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ' Only the first FONDO note gets 50 points of top padding, which separates the
                    ' bottom notes from the last invoice line. Later FONDO notes and all TESTATA
                    ' notes get the normal 3.
                    If Posizione = "FONDO" Then
                        If Primo = True Then
                            CellDescriptions.Paddings.Top = 50
                            CellDescriptions.Paddings.Bottom = 3
                            Primo = False
                        Else
                            CellDescriptions.Paddings.Vertical = 3
                        End If
                    Else
                        CellDescriptions.Paddings.Vertical = 3
                    End If
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Dim DescrizioneProdotto As Siberix.Report.Text.IText = CellDescriptions.AddText
                    DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    DescrizioneProdotto.Style = StyleDatiGenerali
                    ' Note text goes through AddRichContent rather than the AddContent used for
                    ' the other values, so the library receives it as rich content styled by
                    ' default with 7-point italic.
                    DescrizioneProdotto.AddRichContent(Item.Nota)


                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(15)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(5)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle
                End If
            Next
        Catch ex As Exception
            ' A failure stops at the note being drawn. Earlier notes stay printed, and the caller
            ' goes on with the lines.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the header notes, then the lines grouped by subgroup, then the bottom notes and the
    ''' deposits already paid. While drawing, it accumulates TotaleMerce, TotaleAValore,
    ''' TotaleSconti, NCapi and the VAT map read by the footer.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef TotaleMerce As Decimal, ByRef TotaleAValore As Decimal, ByRef TotaleSconti As Decimal, ByRef NCapi As Integer)
        Try
            Dim StyleDatiGenerali As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Container As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Descrizione As Siberix.Report.Text.IText

            ' LinguaDescrizione is reset for each line. It holds the value
            ' Utility.CarattereControlloEan16 returns for the line's product code, and that value
            ' is appended to the printed code.
            Dim LinguaComposione As String = ""
            Dim LinguaDescrizione As String = ""
            ' Composition texts use the customer's language, or "IT" when none is set. This choice
            ' is independent of the it/en label dictionary chosen in GeneraStampa.
            If (Intestatario.Lingua & "").Trim <> "" Then
                LinguaComposione = Intestatario.Lingua
            Else
                LinguaComposione = "IT"
            End If

            Dim OrderDescriptions As New SortedList

            'Note Testata Documento
            Dim ListT As ArrayList = FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Entita, PWKernel.FunzioniCommenti.NoteDaRecuperare.TestataDocumento)
            ' Header notes are printed before any line. The same ListT is filtered again for FONDO
            ' after the lines, so the notes are read once and then split by position.
            PDF_Body_RigheDoc_Dati_Note(DBData, Table, ListT, "TESTATA")

            'Righe di Stampa
            Dim Settore As String = ""
            Dim CodicePropForeign As String = ""
            Dim ProgCicloNonProduttivo As Integer = 0
            ' Lines come back with their notes as text in ListaNote, which
            ' PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata later filters for each line.
            Dim ListaRighe As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testo)
            ' One product object is reused. Each product line overwrites it with a fresh
            ' PrelevaProdotto result.
            Dim Prodotto As New PWKernel.FunzioniProdotti.Prodotto

            ' Lines are grouped by the product's SottoGruppo in a SortedList, so groups print in
            ' key order, not document order. Lines within a group keep the order in which
            ' RecuperaRigheFatturaProforma returned them. Every non-product line goes into the
            ' single "altrerighe" group, which takes its place among the subgroup keys by sort
            ' order like any other key.
            Dim ListaProdotti As New SortedList
            For Each ItemR In ListaRighe
                Dim RigaFattura As FunzioniFattureProforma.RigaFatturaProforma = ItemR
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    ' The product registry is read only to learn the subgroup used as the grouping
                    ' key. The code, description, price and amount printed later all come from the
                    ' line itself.
                    Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, False, False)
                    ' A product code missing from the registry throws to this method's handler,
                    ' which logs it. No line is printed at all, because grouping finishes before
                    ' any row is drawn. The totals stay at zero, but the footer is still drawn
                    ' with them.
                    If Prodotto.Codice.Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaFattura.Prodotto)
                    ' Example: lines B1, A1 and B2 in document order, with subgroups B, A and B,
                    ' print as A1, then B1 and B2.
                    If ListaProdotti.ContainsKey(Prodotto.SottoGruppo) Then
                        ListaProdotti(Prodotto.SottoGruppo).add(RigaFattura)
                    Else
                        Dim NewItem As New ArrayList
                        NewItem.Add(RigaFattura)
                        ListaProdotti.Add(Prodotto.SottoGruppo, NewItem)
                    End If
                Else
                    If ListaProdotti.ContainsKey("altrerighe") Then
                        ListaProdotti("altrerighe").add(RigaFattura)
                    Else
                        Dim NewItem As New ArrayList
                        NewItem.Add(RigaFattura)
                        ListaProdotti.Add("altrerighe", NewItem)
                    End If
                End If
            Next

            'Verifica la posizione del commento 
            Dim DizionarioNote As IDictionaryEnumerator = ListaProdotti.GetEnumerator
            ' The enumerator walks the SortedList in key order and hands each group's ArrayList of
            ' lines to the inner loop.
            While DizionarioNote.MoveNext
                Dim ItemSorted As DictionaryEntry = DizionarioNote.Current
                For Each ItemR In ItemSorted.Value
                    Dim RigaFattura As FunzioniFattureProforma.RigaFatturaProforma = ItemR
                    LinguaDescrizione = ""

                    '------------------------------------------
                    ' Prima Riga: Codice - Descrizione - Sconti
                    '------------------------------------------
                    Container = Table.AddRow
                    Cella = Container.AddCell
                    'codice prodotto
                    Cella.Width = New Siberix.Report.RelativeWidth(15)
                    ' Only the code cell carries a left border, at the table's left edge. Each
                    ' cell draws its own right border, so the widths 15/35/10/10/15/10/5 must
                    ' match the title row.
                    Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Paddings.Top = 5
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Descrizione = Cella.AddText
                    Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Descrizione.Style = StyleDatiGenerali

                    'Carattere di controllo del codice
                    LinguaDescrizione = Utility.CarattereControlloEan16(RigaFattura.Prodotto)
                    ' A result below zero throws to this method's handler, which ends the loop.
                    ' This line's row stays with its empty code cell, and no later line, bottom
                    ' note or deposit is drawn. The totals keep what the earlier lines added.
                    If LinguaDescrizione < 0 Then Throw New Exception("er_carattereControllo_Prodotto_" & RigaFattura.Prodotto)

                    Select Case RigaFattura.TipoRiga
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.spese
                            ' Product and expense rows show the code followed by that value. Every
                            ' other row type prints a single space in the code cell.
                            Descrizione.AddContent(RigaFattura.Prodotto & LinguaDescrizione)
                        Case Else
                            Descrizione.AddContent(" ")
                    End Select

                    'Descrizione prodotto
                    Cella = Container.AddCell
                    Cella.Width = New Siberix.Report.RelativeWidth(35)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Paddings.Top = 5
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Descrizione = Cella.AddText
                    Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Descrizione.Style = StyleDatiGenerali
                    Select Case RigaFattura.TipoRiga
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.spese
                            Descrizione.AddContent(RigaFattura.DescrizioneProdotto)
                        ' Only the row types listed here get a description; a row type outside
                        ' both lists leaves the cell empty.
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.TrasportoSpesa, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittivo, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Supplemento
                            Descrizione.AddContent(RigaFattura.DescrizioneProdotto)
                    End Select

                    'Qta
                    Cella = Container.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)
                    Cella.Paddings.Top = 5
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Descrizione = Cella.AddText
                    Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Descrizione.Style = StyleDatiGenerali
                    ' Descriptive rows show no quantity, price, discount, amount or VAT code.
                    ' NCapi counts only Prodotto and Supplemento quantities, so expense and
                    ' transport rows add no pieces.
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittivo Then
                        ' Quantities use NumeroDecimaliQta: 3 with two decimals prints as 3.00
                        ' under a culture that uses a decimal point.
                        Descrizione.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQta))
                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Supplemento Then NCapi += RigaFattura.Quantita
                    Else
                        Descrizione.AddContent(" ")
                    End If

                    'Prezzo
                    Cella = Container.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)
                    Cella.Paddings.Top = 5
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Descrizione = Cella.AddText
                    Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Descrizione.Style = StyleDatiGenerali
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittivo Then
                        ' The price uses the value decimals and is printed as stored, without the
                        ' 2-decimal rounding that the amount gets.
                        Descrizione.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
                    Else
                        Descrizione.AddContent(" ")
                    End If

                    'Sconto
                    Cella = Container.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(15)
                    Cella.Paddings.Top = 5
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Descrizione = Cella.AddText
                    Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Descrizione.Style = StyleDatiGenerali
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittivo Then
                        ' Builds up to three cascaded discounts joined with " + " and closed with
                        ' "%". With NumeroDecimaliSconti = 2, discounts 10 and 5 print "10.00 +
                        ' 5.00 %". Zero discounts are skipped, and " + " stands only between printed
                        ' discounts, so a zero first discount leaves no leading " + ". The values are
                        ' strings read with Decimal.Parse, so a blank discount throws and stops
                        ' the line loop.
                        Dim Sconto As String = ""
                        If Decimal.Parse(RigaFattura.Sconto1) > 0 Then Sconto &= Decimal.Parse(RigaFattura.Sconto1).ToString("N" & NumeroDecimaliSconti)
                        If Decimal.Parse(RigaFattura.Sconto2) > 0 Then Sconto &= If(Sconto <> "", " + ", "") & Decimal.Parse(RigaFattura.Sconto2).ToString("N" & NumeroDecimaliSconti)
                        If Decimal.Parse(RigaFattura.Sconto3) > 0 Then Sconto &= If(Sconto <> "", " + ", "") & Decimal.Parse(RigaFattura.Sconto3).ToString("N" & NumeroDecimaliSconti)
                        If Decimal.Parse(RigaFattura.Sconto1) > 0 OrElse Decimal.Parse(RigaFattura.Sconto2) > 0 OrElse Decimal.Parse(RigaFattura.Sconto3) > 0 Then Descrizione.AddContent(Sconto & " %") Else Descrizione.AddContent(" ")
                    End If

                    'Importo
                    Cella = Container.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)
                    Cella.Paddings.Top = 5
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Descrizione = Cella.AddText
                    Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Descrizione.Style = StyleDatiGenerali
                    ' The amount is rounded to 2 decimals before formatting, so when
                    ' NumeroDecimaliValori is above 2 the extra digits always print as zeros.
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittivo Then Descrizione.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N" & NumeroDecimaliValori))
                    ' Totals by row type: Prodotto and Supplemento go to TotaleMerce. spese and
                    ' TrasportoSpesa go to TotaleSconti when negative and to TotaleAValore
                    ' otherwise. Descrittivo adds to none. Example: a product at 100.00, an
                    ' expense at 10.00 and an expense at -5.00 give merce 100.00, a valore 10.00
                    ' and sconti -5.00.
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Supplemento Then
                        ' TotaleMerce adds the unrounded amount, while the VAT map below adds each
                        ' amount rounded. Three lines of 10.004 give TotaleMerce 30.012, printed
                        ' as 30.01, while their VAT code holds 30.00.
                        TotaleMerce += RigaFattura.VaTot
                    ElseIf RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.spese OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TrasportoSpesa Then
                        ' A negative expense such as -5.00 goes to TotaleSconti, and the footer
                        ' prints it later with its sign flipped.
                        If RigaFattura.VaTot < 0 Then TotaleSconti += RigaFattura.VaTot Else TotaleAValore += RigaFattura.VaTot
                    End If

                    'Iva
                    Cella = Container.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(5)
                    Cella.Paddings.Top = 5
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Descrizione = Cella.AddText
                    Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Descrizione.Style = StyleDatiGenerali
                    ' The VAT code is printed as stored and is the same string used as the key of
                    ' the VAT map.
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittivo Then Descrizione.AddContent(RigaFattura.CodiceIva)

                    ' Every row type adds its amount under its VAT code, descriptive ones
                    ' included. Each amount is rounded to 2 decimals before it is added, so
                    ' rounding happens per line. Two lines of 10.004 give 20.00 taxable, not the
                    ' 20.01 that summing first and rounding after would give.
                    If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) Then
                        ' The Hashtable holds boxed Decimals, so the current value is read,
                        ' increased and written back. It cannot be updated in place.
                        Dim Imponibile As Decimal = ElencoImponibili(RigaFattura.CodiceIva)
                        Imponibile += Math.Round(RigaFattura.VaTot, 2)
                        ElencoImponibili(RigaFattura.CodiceIva) = Imponibile
                    Else
                        Dim Imponibile As Decimal = 0
                        Imponibile = Math.Round(RigaFattura.VaTot, 2)
                        ' The first occurrence of a code creates its entry with this line's
                        ' rounded amount.
                        ElencoImponibili.Add(RigaFattura.CodiceIva, Imponibile)
                    End If

                    '------------------------------------------
                    ' Seconda Riga: Composizione Combinata
                    '------------------------------------------
                    PDF_Body_RigheDoc_Dati_RigaComposizione(DBData, Table, RigaFattura, LinguaComposione)

                    '------------------------------------------
                    ' Terza Riga: Descrizioni
                    '------------------------------------------
                    PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(DBData, Table, RigaFattura)
                Next

            End While

            'Note di Fondo Riaparazione
            PDF_Body_RigheDoc_Dati_Note(DBData, Table, ListT, "FONDO")

            'stampa la riga degli acconti
            Dim QUERY As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            ' Fill reads every deposit row of this invoice through the company connection, which
            ' is already open and is left open.
            Dim ODBCCOMMAND As New Data.Odbc.OdbcCommand(QUERY, DBData)
            Dim ODBCDAPTER As New Data.Odbc.OdbcDataAdapter(ODBCCOMMAND)
            Dim DT As New DataTable
            ODBCDAPTER.Fill(DT)
            ' Prints one full-width row per deposit, with a fixed Italian text. DATA must be a
            ' yyyyMMdd string, and VALORE is formatted with plain "N", which uses the current
            ' culture's default decimals rather than NumeroDecimaliValori. These rows do not
            ' change any total; deposits affect only the due dates computed in the footer.
            For Each ROW In DT.Rows
                ' One row per deposit, in whatever order the database returns them; the query has
                ' no ORDER BY.
                Container = Table.AddRow
                Cella = Container.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(100)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Descrizione = Cella.AddText
                Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Descrizione.Style = StyleDatiGenerali
                Descrizione.AddContent("Già pagato con acconto in data " & DateTime.ParseExact(ROW("DATA"), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(ROW("VALORE")).ToString("N"))
            Next
        Catch ex As Exception
            ' Any failure ends the line area here, from the product checks to a deposit whose DATA
            ' cannot be parsed. PDF_Body still draws the totals footer with what was summed before
            ' the failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Draws one row for a sales-invoice line showing a product reference code. It asks
    ''' FunzioniProdotti for references of type FatturazioneAttiva for the line's product, holder
    ''' and invoice date, and uses only the first one returned. The seven cells follow the
    ''' line-table widths, and only the description cell can get text.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RigaReferenze(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFatt As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            Dim StyleDatiDettaglio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim StyleDatiGenerali As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim ListaReferenzeProdotto As ArrayList = Nothing
            ' A new reference is kept when the list is empty or missing, so its Chiave decides
            ' below whether anything prints.
            Dim Referenza As New FunzioniProdotti.ReferenzaProdotto
            ListaReferenzeProdotto = FunzioniProdotti.RecuperaListaReferenzeProdottoEntitaTipo(DBData, RigaFatt.Prodotto, RigaFatt.CodiceIntestatario, FunzioniProdotti.TipoReferenza.FatturazioneAttiva, RigaFatt.DataFattura)

            If Not ListaReferenzeProdotto Is Nothing AndAlso ListaReferenzeProdotto IsNot DBNull.Value AndAlso ListaReferenzeProdotto.Count > 0 Then
                Referenza = ListaReferenzeProdotto.Item(0)
            End If

            Dim NumeroPagina As String = ""

            Dim TableRowDescriptions As Siberix.Report.Table.IRow = Table.AddRow
            Dim CellDescriptions As Siberix.Report.Table.ICell = TableRowDescriptions.AddCell

            CellDescriptions.Width = New Siberix.Report.RelativeWidth(15)
            CellDescriptions.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescriptions.Paddings.Top = 5
            CellDescriptions.Paddings.Horizontal = 3
            CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim DescrizioneProdotto As Siberix.Report.Text.IText = CellDescriptions.AddText
            DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            DescrizioneProdotto.Style = StyleDatiDettaglio

            CellDescriptions = TableRowDescriptions.AddCell
            CellDescriptions.Width = New Siberix.Report.RelativeWidth(35)
            CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The description cell uses 1 point of vertical padding, against the 5-point top
            ' padding of the other cells in the row.
            CellDescriptions.Paddings.Vertical = 1
            CellDescriptions.Paddings.Horizontal = 3

            DescrizioneProdotto = CellDescriptions.AddText
            DescrizioneProdotto.Style = StyleDatiGenerali

            DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left

            ' Both a positive Chiave and a non-blank code are required. The label is not
            ' upper-cased: with a dictionary text "Cod. rif." and code R77 the cell reads "Cod.
            ' rif. R77", and without the key it reads "elrelin_codref R77".
            If Referenza.Chiave > 0 AndAlso (Referenza.CodiceReferenzaProdotto & "").Trim <> "" Then
                If Language.ContainsKey("elrelin_codref") Then
                    NumeroPagina = Language("elrelin_codref")
                Else
                    NumeroPagina = "elrelin_codref"
                End If
                NumeroPagina &= " " & Referenza.CodiceReferenzaProdotto
            End If
            DescrizioneProdotto.AddContent(NumeroPagina)

            CellDescriptions = TableRowDescriptions.AddCell
            CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
            CellDescriptions.Paddings.Top = 5
            CellDescriptions.Paddings.Horizontal = 3
            CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

            DescrizioneProdotto = CellDescriptions.AddText
            DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            DescrizioneProdotto.Style = StyleDatiDettaglio

            CellDescriptions = TableRowDescriptions.AddCell
            CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
            CellDescriptions.Paddings.Top = 5
            CellDescriptions.Paddings.Horizontal = 3
            CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

            DescrizioneProdotto = CellDescriptions.AddText
            DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            DescrizioneProdotto.Style = StyleDatiDettaglio

            CellDescriptions = TableRowDescriptions.AddCell
            CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescriptions.Width = New Siberix.Report.RelativeWidth(15)
            CellDescriptions.Paddings.Top = 5
            CellDescriptions.Paddings.Horizontal = 3
            CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

            DescrizioneProdotto = CellDescriptions.AddText
            DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            DescrizioneProdotto.Style = StyleDatiDettaglio

            CellDescriptions = TableRowDescriptions.AddCell
            CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
            CellDescriptions.Paddings.Top = 5
            CellDescriptions.Paddings.Horizontal = 3
            CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

            DescrizioneProdotto = CellDescriptions.AddText
            DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            DescrizioneProdotto.Style = StyleDatiDettaglio

            CellDescriptions = TableRowDescriptions.AddCell
            CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescriptions.Width = New Siberix.Report.RelativeWidth(5)
            CellDescriptions.Paddings.Top = 5
            CellDescriptions.Paddings.Horizontal = 3
            CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

            DescrizioneProdotto = CellDescriptions.AddText
            DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            DescrizioneProdotto.Style = StyleDatiDettaglio

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints one row per composition part of the product, ordered by PROGRIGA. Each row holds the
    ''' part description from an_prod_comppart, followed by one line per matching an_prod_comp
    ''' record. Each record contributes up to six percentage/fibre pairs: COP883/COCDFI, then
    ''' COP88A/COCDF1 up to COP88E/COCDF5. Fibre texts are looked up in the composition language
    ''' passed in. A product with no composition parts gets no row here.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RigaComposizione(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureProforma.RigaFatturaProforma, ByVal LiguaComposizone As String)
        Try
            Dim StyleDatiGenerali As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim StyleDatiDettaglio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Gray)

            'Contiene la composizione dell'articolo
            Dim Composizione As String = ""
            Dim ComposizioneNome As String = ""

            ' The ? placeholder is positional for ODBC, so the name passed to AddWithValue is only
            ' a label. Composition parts come back sorted by PROGRIGA.
            Dim QUERY As String = "SELECT * from elrelin_an_prod_acomp where codiceprodotto=? ORDER BY PROGRIGA ASC"
            Dim ODBCCOMMAND As New Data.Odbc.OdbcCommand(QUERY, DBData)
            ODBCCOMMAND.Parameters.AddWithValue("codiceprodotto", RigaFattura.Prodotto & "")
            ' Using closes the reader even when a Decimal.Parse further down throws, before
            ' control reaches the catch.
            Using ODBCREADER As Data.Odbc.OdbcDataReader = ODBCCOMMAND.ExecuteReader
            While ODBCREADER.Read
                ' Composizione is rebuilt for each part, so two parts never share a row.
                Composizione = (Utility.GetCodeValue(DBData, "an_prod_comppart", (ODBCREADER("TIPORIGACOMP") & "").trim, "CODICE", "DESCRIZIONE", True) & "").trim()
                'query sulla composizione
                QUERY = "SELECT * from an_prod_comp where COCDCM=?"
                ' ODBCCOMMAND is reassigned while the outer reader is still open. The reader was
                ' already produced by the earlier command, so the outer loop goes on unaffected.
                ODBCCOMMAND = New Data.Odbc.OdbcCommand(QUERY, DBData)
                ODBCCOMMAND.Parameters.AddWithValue("COCDCM", (ODBCREADER("CODCOMPOSIZIONE") & "").trim)
                Using ODBCREADER2 As Data.Odbc.OdbcDataReader = ODBCCOMMAND.ExecuteReader
                While ODBCREADER2.Read
                    ' ComposizioneNome is rebuilt for each record, and only percentages above zero
                    ' are printed. Example with NumeroDecimaliValori = 2: COP883 = 60 and COP88A =
                    ' 40 give "60.00 <fibre> 40.00 <fibre>", with the decimal separator of the
                    ' current culture. A blank or non-numeric percentage makes Decimal.Parse
                    ' throw. That ends composition output for this line, while the line itself
                    ' stays printed.
                    ComposizioneNome = ""
                    ' The language filter is rebuilt for each record and used for all six fibre
                    ' lookups of that record. LiguaComposizone is placed between single quotes.
                    Dim CollectionComposizione As New Specialized.StringCollection
                    CollectionComposizione.Add("LINGUA='" & LiguaComposizone & "'")
                    ' The first pair adds no leading space, but later pairs do. A record whose
                    ' first percentage is zero therefore starts with a space, for example " 40.00
                    ' <fibre>".
                    If Decimal.Parse((ODBCREADER2("COP883") & "").trim) > 0 Then
                        ComposizioneNome &= Decimal.Parse((ODBCREADER2("COP883") & "").trim).ToString("N" & NumeroDecimaliValori)
                        ComposizioneNome = ComposizioneNome & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (ODBCREADER2("COCDFI") & "").trim, "CODICE", "DESCCOMP", True, CollectionComposizione) & "").trim()
                    End If
                    If Decimal.Parse((ODBCREADER2("COP88A") & "").trim) > 0 Then
                        ComposizioneNome = ComposizioneNome & " " & Decimal.Parse((ODBCREADER2("COP88A") & "").trim).ToString("N" & NumeroDecimaliValori)
                        ComposizioneNome = ComposizioneNome & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (ODBCREADER2("COCDF1") & "").trim, "CODICE", "DESCCOMP", True, CollectionComposizione) & "").trim()
                    End If
                    If Decimal.Parse((ODBCREADER2("COP88B") & "").trim) > 0 Then
                        ComposizioneNome = ComposizioneNome & " " & Decimal.Parse((ODBCREADER2("COP88B") & "").trim).ToString("N" & NumeroDecimaliValori)
                        ComposizioneNome = ComposizioneNome & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (ODBCREADER2("COCDF2") & "").trim, "CODICE", "DESCCOMP", True, CollectionComposizione) & "").trim()
                    End If
                    If Decimal.Parse((ODBCREADER2("COP88C") & "").trim) > 0 Then
                        ComposizioneNome = ComposizioneNome & " " & Decimal.Parse((ODBCREADER2("COP88C") & "").trim).ToString("N" & NumeroDecimaliValori)
                        ComposizioneNome = ComposizioneNome & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (ODBCREADER2("COCDF3") & "").trim, "CODICE", "DESCCOMP", True, CollectionComposizione) & "").trim()
                    End If
                    If Decimal.Parse((ODBCREADER2("COP88D") & "").trim) > 0 Then
                        ComposizioneNome = ComposizioneNome & " " & Decimal.Parse((ODBCREADER2("COP88D") & "").trim).ToString("N" & NumeroDecimaliValori)
                        ComposizioneNome = ComposizioneNome & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (ODBCREADER2("COCDF4") & "").trim, "CODICE", "DESCCOMP", True, CollectionComposizione) & "").trim()
                    End If
                    If Decimal.Parse((ODBCREADER2("COP88E") & "").trim) > 0 Then
                        ComposizioneNome = ComposizioneNome & " " & Decimal.Parse((ODBCREADER2("COP88E") & "").trim).ToString("N" & NumeroDecimaliValori)
                        ComposizioneNome = ComposizioneNome & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (ODBCREADER2("COCDF5") & "").trim, "CODICE", "DESCCOMP", True, CollectionComposizione) & "").trim()
                    End If
                    ' Each record ends with a line break, so several records stack inside the same
                    ' description cell under the part name.
                    Composizione = Composizione & " " & ComposizioneNome & "" & Environment.NewLine
                End While
                End Using

                ' The part row repeats the seven column widths with empty cells so the vertical
                ' borders stay continuous.
                Dim TableRowDescriptions As Siberix.Report.Table.IRow = Table.AddRow
                Dim CellDescriptions As Siberix.Report.Table.ICell = TableRowDescriptions.AddCell

                CellDescriptions.Width = New Siberix.Report.RelativeWidth(15)
                CellDescriptions.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDescriptions.Paddings.Top = 5
                CellDescriptions.Paddings.Horizontal = 3
                CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Dim DescrizioneProdotto As Siberix.Report.Text.IText = CellDescriptions.AddText
                DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                DescrizioneProdotto.Style = StyleDatiGenerali

                CellDescriptions = TableRowDescriptions.AddCell
                CellDescriptions.Width = New Siberix.Report.RelativeWidth(35)
                CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ' Only the description cell has 1-point vertical padding. The other cells use the
                ' 5-point top padding of the line rows.
                CellDescriptions.Paddings.Vertical = 1
                CellDescriptions.Paddings.Horizontal = 3

                DescrizioneProdotto = CellDescriptions.AddText
                DescrizioneProdotto.Style = StyleDatiDettaglio

                DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' The cell text is the part description, then for each record a space, the record
                ' text and a line break. A part OUTER with one record "60.00 <fibre>" gives "OUTER
                ' 60.00 <fibre>" followed by a line break. A part with no records prints only its
                ' description.
                DescrizioneProdotto.AddContent(Composizione)

                CellDescriptions = TableRowDescriptions.AddCell
                CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
                CellDescriptions.Paddings.Top = 5
                CellDescriptions.Paddings.Horizontal = 3
                CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                DescrizioneProdotto = CellDescriptions.AddText
                DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                DescrizioneProdotto.Style = StyleDatiGenerali

                CellDescriptions = TableRowDescriptions.AddCell
                CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
                CellDescriptions.Paddings.Top = 5
                CellDescriptions.Paddings.Horizontal = 3
                CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                DescrizioneProdotto = CellDescriptions.AddText
                DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                DescrizioneProdotto.Style = StyleDatiGenerali

                CellDescriptions = TableRowDescriptions.AddCell
                CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDescriptions.Width = New Siberix.Report.RelativeWidth(15)
                CellDescriptions.Paddings.Top = 5
                CellDescriptions.Paddings.Horizontal = 3
                CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                DescrizioneProdotto = CellDescriptions.AddText
                DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                DescrizioneProdotto.Style = StyleDatiGenerali

                CellDescriptions = TableRowDescriptions.AddCell
                CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
                CellDescriptions.Paddings.Top = 5
                CellDescriptions.Paddings.Horizontal = 3
                CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                DescrizioneProdotto = CellDescriptions.AddText
                DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                DescrizioneProdotto.Style = StyleDatiGenerali

                CellDescriptions = TableRowDescriptions.AddCell
                CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDescriptions.Width = New Siberix.Report.RelativeWidth(5)
                CellDescriptions.Paddings.Top = 5
                CellDescriptions.Paddings.Horizontal = 3
                CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                DescrizioneProdotto = CellDescriptions.AddText
                DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
                DescrizioneProdotto.Style = StyleDatiGenerali
            End While
            End Using
        Catch ex As Exception
            ' A failure is logged here, and the caller goes on to draw this line's notes and then
            ' the next line.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints one row per line note whose RIPORTASUFATTURA flag reads "true" in any letter case;
    ''' other notes are ignored. The text goes in the description column, and the other cells stay
    ''' empty to keep the column borders.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureProforma.RigaFatturaProforma)
        Try
            Dim StyleDatiGenerali As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            Dim TableRowDescriptions As Siberix.Report.Table.IRow
            ' Each note of the line is tested on its own, and matching notes print in list order.
            For Each ItemNota In RigaFattura.ListaNote
                Dim Nota As PWKernel.FunzioniCommenti.Nota = ItemNota
                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" Then
                    Dim CellDescriptions As Siberix.Report.Table.ICell

                    TableRowDescriptions = Table.AddRow
                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(15)
                    CellDescriptions.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(35)
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Dim DescrizioneProdotto As Siberix.Report.Text.IText = CellDescriptions.AddText
                    DescrizioneProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    DescrizioneProdotto.Style = StyleDatiGenerali
                    DescrizioneProdotto.AddRichContent(Nota.Nota)

                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(15)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(10)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    CellDescriptions = TableRowDescriptions.AddCell
                    CellDescriptions.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDescriptions.Width = New Siberix.Report.RelativeWidth(5)
                    CellDescriptions.Paddings.Top = 5
                    CellDescriptions.Paddings.Horizontal = 3
                    CellDescriptions.Alignment.Vertical = Siberix.Report.Alignment.Middle
                End If
            Next
        Catch ex As Exception
            ' A failure ends the notes for this line only; the caller then moves on to the next
            ' line.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The divider is drawn where the line table breaks across pages (Inner = True). Its text is
    ''' fixed Italian and is not taken from Language.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable)

        Try
            Dim StyleDatiTestataCorpo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Divider1 As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            Divider1.Inner = True
            Dim CellDivider As Siberix.Report.Table.ICell = Divider1.AddCell
            Dim Container As Siberix.Report.Table.ITable = CellDivider.AddTable
            Container.Spacings.All = 0
            Container.Paddings.All = 0
            Dim RigaContainer As Siberix.Report.Table.IRow = Container.AddRow
            Dim ContainerDatiDocLeft As Siberix.Report.Table.ICell = RigaContainer.AddCell
            ContainerDatiDocLeft.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ContainerDatiDocLeft.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TestoLeft As Siberix.Report.Text.IText = ContainerDatiDocLeft.AddText
            TestoLeft.Style = StyleDatiTestataCorpo
            TestoLeft.Alignment = Siberix.Report.TextAlignment.Center
            TestoLeft.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

        Catch ex As Exception
            ' A failure leaves the line table without a page-break divider. The lines and the
            ' closing row are unaffected.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region
#End Region

#Region "TabellaFooter"
    ''' <summary>
    ''' Draws the totals area under the lines; all of its content comes from
    ''' PDF_Body_TabellaFooter_TotaleFattura.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef TotaleMerce As Decimal, ByRef TotaleAValore As Decimal, ByRef TotaleSconti As Decimal, ByRef NCapi As Integer)
        Try
            Dim StyleDatiBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleIva As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)

            ' The table received here is the outer body table, not the nested line table. The
            ' totals rows are therefore added after the row holding the data box and lines,
            ' outside the headers that repeat on each page.
            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario, TotaleMerce, TotaleAValore, TotaleSconti, NCapi)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Footer rows in order: goods, value, discount and piece totals; the VAT summary with due
    ''' dates; weights and invoice totals; transport and signature boxes; goods appearance and
    ''' parcels. Each label row and the value row under it must use matching widths (15/15/40/20/10,
    ''' 30/20/20/30, 15/15/20/20/30, 30/40/30 and 50/20/30).
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef TotaleMerce As Decimal, ByRef TotaleAValore As Decimal, ByRef TotaleSconti As Decimal, ByRef NCapi As Integer)
        Try

            ' The payment-method helper is used only when the invoice has no stored due dates.
            Dim ModPag As New PWKernel.FunzioniModalitaPagamento(Login)
            Dim StyleDatiBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleIva As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StyleImponibile As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            Dim StyleDescrImponibile As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            Dim StyleIntet As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            ' StyleIntet (5 points) sets every label row, and StyleTotale, its bold form, sets the
            ' invoice-total label. StyleIva (8 points) sets the values, and StyleDatiBold (9 bold)
            ' sets the invoice total itself.
            Dim StyleTotale As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim RigaContainer As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            'RIGA 1
            RigaContainer = Table.AddRow
            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            ' Row 1 is a label row. Its first cell opens the left edge, and each cell draws a top
            ' rule that separates the totals from the closing row of the lines.
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("totalemerce") Then
                Testo.AddContent(Language("totalemerce").ToUpper)
            Else
                Testo.AddContent("TOTALE MERCE")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("totaleavalore") Then
                Testo.AddContent(Language("totaleavalore").ToUpper)
            Else
                Testo.AddContent("TOTALE A VALORE")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            ' This 40-wide label cell stays blank. The cell under it carries the
            ' elrelin_doccontributoconai text instead of a value.
            Testo.AddContent(" ")

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("totalesconti") Then
                Testo.AddContent(Language("totalesconti").ToUpper)
            Else
                Testo.AddContent("TOTALE SCONTI")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("ncapi") Then
                Testo.AddContent(Language("ncapi").ToUpper)
            Else
                Testo.AddContent("N° CAPI")
            End If

            'RIGA 2
            RigaContainer = Table.AddRow
            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleIva
            ' Zero totals print a blank rather than a formatted 0.
            If TotaleMerce <> 0 Then
                ' The total is rounded to 2 decimals and then formatted with the value decimals,
                ' so 30.012 prints as 30.01 with two decimals.
                Testo.AddContent(Math.Round(TotaleMerce, 2).ToString("N" & NumeroDecimaliValori))
            Else
                Testo.AddContent(" ")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleIva
            ' TotaleAValore holds the non-negative expense and transport amounts and is printed
            ' the same way as the goods total.
            If TotaleAValore <> 0 Then
                Testo.AddContent(Math.Round(TotaleAValore, 2).ToString("N" & NumeroDecimaliValori))
            Else
                Testo.AddContent(" ")
            End If


            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIva
            If Language.ContainsKey("elrelin_doccontributoconai") Then
                Testo.AddContent(Language("elrelin_doccontributoconai").ToUpper)
            Else
                ' A missing key prints the key name itself rather than readable text.
                Testo.AddContent("elrelin_doccontributoconai")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleIva
            If TotaleSconti <> 0 Then
                ' TotaleSconti holds negative amounts, so it is negated for printing: a sum of
                ' -5.00 shows as 5.00.
                Testo.AddContent((-Math.Round(TotaleSconti, 2)).ToString("N" & NumeroDecimaliValori))
            Else
                Testo.AddContent(" ")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleIva
            ' The piece count is formatted with the quantity decimals, so whole pieces still show
            ' NumeroDecimaliQta zeros.
            If NCapi > 0 Then
                Testo.AddContent(NCapi.ToString("N" & NumeroDecimaliQta))
            Else
                Testo.AddContent(" ")
            End If

            'RIGA 3
            RigaContainer = Table.AddRow
            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            ' Row 3 switches to 30/20/20/30 for the VAT summary: code and description, taxable
            ' amount, tax, and due dates.
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("codiceivadesc") Then
                Testo.AddContent(Language("codiceivadesc").ToUpper)
            Else
                Testo.AddContent("CODICE IVA / DESCRIZIONE ")
            End If

            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("htpdoc_imponibile") Then
                Testo.AddContent(Language("htpdoc_imponibile").ToUpper)
            Else
                Testo.AddContent("IMPONIBILE")
            End If

            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("importoiva") Then
                Testo.AddContent(Language("importoiva").ToUpper)
            Else
                Testo.AddContent("IMPORTO  IVA")
            End If

            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("datascadimporto") Then
                Testo.AddContent(Language("datascadimporto").ToUpper)
            Else
                Testo.AddContent("DATA SCAD. IMPORTO")
            End If


            'Riga 
            'Codice IVA
            'Descrizione IVA
            'Imponibile
            'Imposta

            'Scadenze
            'Data scadenza    Imponibile

            'Contiene Codice IVA-Descrizione-Imponibile-Imposta
            Dim CodiceIva As String = ""
            Dim DescrizioneIvaImponibile As String = ""
            Dim DescrizioneIvaImposta As String = ""
            'Contiene la Data di scadenza-Imponibile
            Dim DataScadenzaImponibile As String = ""
            Dim TotaleImponibile As Decimal = 0
            Dim TotaleImposta As Decimal = 0
            Dim DescrizioneIva As String
            ' Builds three parallel multi-line texts, one line per VAT code, for the description,
            ' taxable and tax cells. Each branch appends exactly one line per code, using a single
            ' space when the value is zero, so the three cells stay aligned line by line. Codes
            ' come out in Hashtable order, which is not sorted.
            If Not ElencoImponibili Is Nothing Then
                Dim DictionaryEnumerator As IDictionaryEnumerator = ElencoImponibili.GetEnumerator()
                Do While DictionaryEnumerator.MoveNext()
                    ' A blank VAT code is skipped entirely: it shows in none of the three columns
                    ' and is left out of TotaleImponibile and TotaleImposta.
                    If (DictionaryEnumerator.key.ToString & "").trim <> "" Then
                        ' The additional description is read first because it decides which of the
                        ' two line formats is used for this code.
                        DescrizioneIva = (Utility.GetCodeValue(DBData, "an_assogiva", DictionaryEnumerator.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True) & "")

                        If (DescrizioneIva & "").trim <> "" Then
                            ' With an additional description the line reads "code - additional -
                            ' description"; without one it reads "code - description".
                            CodiceIva &= (DictionaryEnumerator.key.ToString & " - " & DescrizioneIva & " - " & Utility.GetCodeValue(DBData, "an_assogiva", DictionaryEnumerator.key, "CODICE", "DESCRIZIONE", True).ToString).trim & Environment.NewLine
                        Else
                            CodiceIva &= (DictionaryEnumerator.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", DictionaryEnumerator.key, "CODICE", "DESCRIZIONE", True).ToString).trim & Environment.NewLine
                        End If
                        ' The taxable amount for a code is the sum of its line amounts, each
                        ' already rounded during line drawing.
                        Dim Imponibile As Decimal = DictionaryEnumerator.value
                        TotaleImponibile += Imponibile
                        ' The rate comes from an_assogiva through CDec. A value CDec cannot
                        ' convert throws to this method's handler, and the VAT row and every row
                        ' after it are left undrawn.
                        Dim Aliquota As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", DictionaryEnumerator.key, "CODICE", "ALIQUOTA", True))
                        ' Tax is computed once per VAT code from the summed taxable, not per line.
                        ' It is rounded to 2 decimals with midpoints away from zero. Example:
                        ' 10.25 at 10% gives 1.025, printed as 1.03, where banker's rounding would
                        ' give 1.02.
                        Dim ImportoImposta As Decimal = Math.Round((Imponibile / 100) * Aliquota, 2, MidpointRounding.AwayFromZero)
                        ' Example: taxable amounts of 100.00 and 50.00 under two codes at 22
                        ' percent give 22.00 and 11.00, so TotaleImposta is 33.00.
                        TotaleImposta += ImportoImposta

                        If Imponibile <> 0 Then
                            DescrizioneIvaImponibile &= Math.Round(Imponibile, 2).ToString("N" & NumeroDecimaliValori) & Environment.NewLine
                        Else
                            DescrizioneIvaImponibile &= " " & Environment.NewLine
                        End If
                        If ImportoImposta <> 0 Then
                            DescrizioneIvaImposta &= Math.Round(ImportoImposta, 2).ToString("N" & NumeroDecimaliValori) & Environment.NewLine
                        Else
                            DescrizioneIvaImposta &= " " & Environment.NewLine
                        End If
                    End If
                Loop
            End If

            'PER TUTTO IL PERCORSO
            RigaContainer = Table.AddRow
            ' Row 4 carries the four multi-line texts. The first three cells have no vertical
            ' padding, while the due-date cell has 3, so the first lines of the cells differ by
            ' that padding.
            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Paddings.Left = 3

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIva
            If (CodiceIva & "").Trim <> "" Then
                Testo.AddContent(CodiceIva)
            Else
                Testo.AddContent(" ")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleIva
            ' The taxable text holds one line break per code, and Trim also removes line breaks. A
            ' text made only of blank lines, which is what all-zero amounts produce, counts as
            ' empty and prints a single space.
            If (DescrizioneIvaImponibile & "").Trim <> "" Then
                Testo.AddContent(DescrizioneIvaImponibile)
            Else
                Testo.AddContent(" ")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleIva
            If (DescrizioneIvaImposta & "").Trim <> "" Then
                Testo.AddContent(DescrizioneIvaImposta)
            Else
                Testo.AddContent(" ")
            End If

            'Dataiscadenza    
            Dim Importo As String = ""
            Dim NumeroScadenze As Integer = 1
            ' Always true here, because GeneraStampa stops on a non-positive key before any layout
            ' starts.
            If TestataFattura.Chiave > 0 Then
                'prendi acconto se diverso da 0
                Dim QUERY As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & CStr(TestataFattura.Chiave) & "'"
                Dim ODBCCOMMAND As New Data.Odbc.OdbcCommand(QUERY, DBData)
                ' SUM over no rows returns DBNull, which leaves the deposit at zero.
                Dim VALORE As Object = ODBCCOMMAND.ExecuteScalar
                Dim ACCONTO As Decimal = 0
                If VALORE IsNot DBNull.Value Then
                    ' The deposit total is used only when due dates have to be computed; stored
                    ' due dates are printed without it.
                    ACCONTO = CDec(VALORE)
                End If
                Dim ListaScadenzeFatture As ArrayList = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFattura.Chiave)
                ' Stored due dates are printed as stored, with no deposit applied. Only when none
                ' are stored is a schedule computed from the payment method. That schedule uses
                ' Totale minus the deposits and the tax total built above, not
                ' TestataFattura.TotaleImposte. Example: Totale 1000.00, deposits 200.00 and
                ' computed tax 220.00 give a schedule over 800.00 taxable and 220.00 tax.
                If Not ListaScadenzeFatture Is Nothing AndAlso ListaScadenzeFatture.Count > 0 Then
                    For Each ItemListaScadenze In ListaScadenzeFatture
                        Dim ItemScadenza As FunzioniFattureProforma.ScadenzaFatturaProforma = ItemListaScadenze
                        ' Each stored due date is a yyyyMMdd string. One that ParseExact rejects
                        ' throws to this method's handler, and every footer row after the VAT
                        ' summary is left undrawn.
                        DataScadenzaImponibile &= DateTime.ParseExact(ItemScadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ItemScadenza.Importo.ToString("N" & NumeroDecimaliValori) & Environment.NewLine
                    Next
                Else
                    ' CalcoloScadenze receives the invoice date string, the payment code, the
                    ' total net of deposits, the computed tax and the holder's financial
                    ' attributes. The schedule it returns is printed as it comes.
                    Dim ListaScadenze As ArrayList = ModPag.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - ACCONTO, TotaleImposta, Intestatario.AttributiFinanziari, 0, 0)
                    If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
                        For Each ItemListaScadenze In ListaScadenze
                            Dim ItemScadenza As FunzioniModalitaPagamento.Scadenza = ItemListaScadenze
                            ' A computed line shows each instalment plus its VAT share, so the
                            ' printed amounts add up to taxable plus tax.
                            DataScadenzaImponibile &= DateTime.ParseExact(ItemScadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (CDec(ItemScadenza.ValoreRata) + CDec(ItemScadenza.ValoreIva)).ToString("N" & NumeroDecimaliValori) & Environment.NewLine
                        Next
                    End If
                End If
            End If
            ' The due-date cell is added only after the queries above. If reading or formatting
            ' them throws, this row ends with three cells.
            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIva
            ' When no stored or computed due dates exist, the text stays empty and the cell prints
            ' a single space.
            If (DataScadenzaImponibile & "").Trim <> "" Then
                Testo.AddContent(DataScadenzaImponibile)
            Else
                Testo.AddContent(" ")
            End If

            'Riga 4
            RigaContainer = Table.AddRow
            Cella = RigaContainer.AddCell
            ' Row 5 labels use 15/15/20/20/30 for gross weight, net weight, taxable total, VAT
            ' total and invoice total. The values follow in the next row with the same widths.
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("pesolordokg") Then
                Testo.AddContent(Language("pesolordokg").ToUpper)
            Else
                Testo.AddContent("PESO LORDO KG ")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top


            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("pesonettokg") Then
                Testo.AddContent(Language("pesonettokg").ToUpper)
            Else
                Testo.AddContent("PESO NETTO KG")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("totaleimponibile") Then
                Testo.AddContent(Language("totaleimponibile").ToUpper)
            Else
                Testo.AddContent("TOTALE IMPONIBILE")
            End If


            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("totaleiva") Then
                Testo.AddContent(Language("totaleiva").ToUpper)
            Else
                Testo.AddContent("TOTALE IVA")
            End If


            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleTotale
            If Language.ContainsKey("totalefattura") Then
                Testo.AddContent(Language("totalefattura").ToUpper)
            Else
                Testo.AddContent("TOTALE FATTURA")
            End If

            'Riga 5
            RigaContainer = Table.AddRow
            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleIva
            ' Weights print only when above zero and use the value decimals, not the quantity
            ' ones.
            If TestataFattura.PesoLordo > 0 Then
                Testo.AddContent(TestataFattura.PesoLordo.ToString("N" & NumeroDecimaliValori))
            Else
                Testo.AddContent(" ")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleIva
            If TestataFattura.PesoNetto > 0 Then
                Testo.AddContent(TestataFattura.PesoNetto.ToString("N" & NumeroDecimaliValori))
            Else
                Testo.AddContent(" ")
            End If

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleIva
            ' Totale and TotaleImposte come from the stored header, not from the totals
            ' accumulated from the lines. The invoice total in the last cell is their sum, with
            ' deposits not deducted. Example: 1000.00 + 220.00 = 1220.00.
            Testo.AddContent(TestataFattura.Totale.ToString("N" & NumeroDecimaliValori))

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleIva
            ' The VAT total is the header's stored TotaleImposte, which is computed apart from the
            ' per-code tax shown in the VAT summary above.
            Testo.AddContent(TestataFattura.TotaleImposte.ToString("N" & NumeroDecimaliValori))

            Cella = RigaContainer.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleDatiBold
            Testo.AddContent(Decimal.Parse(TestataFattura.Totale + TestataFattura.TotaleImposte).ToString("N" & NumeroDecimaliValori))

            'Riga 6
            RigaContainer = Table.AddRow
            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            ' Row 7 labels use 30/40/30 for transport responsibility, start of transport and
            ' driver signature.
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("trasportoacura") Then
                Testo.AddContent(Language("trasportoacura").ToUpper)
            Else
                Testo.AddContent("TRASPORTO A CURA DEL ")
            End If

            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("iniziodeltrasporto") Then
                Testo.AddContent(Language("iniziodeltrasporto").ToUpper)
            Else
                Testo.AddContent("INIZIO DEL TRASPORTO O CONSEGNA")
            End If

            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("firmaconducente") Then
                Testo.AddContent(Language("firmaconducente").ToUpper)
            Else
                Testo.AddContent("FIRMA DEL CONDUCENTE")
            End If

            'Rig 7
            RigaContainer = Table.AddRow
            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIva
            If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
                ' The delivery mode code is resolved from an_modcons and trimmed. The other two
                ' cells of this row print a single space.
                Testo.AddContent((Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True) & "").ToString.Trim)
            Else
                Testo.AddContent(" ")
            End If

            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIva
            Testo.AddContent(" ")

            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIva
            Testo.AddContent(" ")

            'Rig 8
            RigaContainer = Table.AddRow
            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            ' Row 9 labels use 50/20/30 for goods appearance, parcel count and recipient
            ' signature.
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("aspettoestbeni") Then
                Testo.AddContent(Language("aspettoestbeni").ToUpper)
            Else
                Testo.AddContent("ASPETTOESTERIOREBENI")
            End If

            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("numerocolli") Then
                Testo.AddContent(Language("numerocolli").ToUpper)
            Else
                Testo.AddContent("NUMERO COLLI")
            End If

            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIntet
            If Language.ContainsKey("firmadestinatario") Then
                Testo.AddContent(Language("firmadestinatario").ToUpper)
            Else
                Testo.AddContent("FIRMA DEL DESTINATARIO")
            End If

            'Rig 9
            RigaContainer = Table.AddRow
            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The last row draws bottom borders on its three cells, which closes the totals box.
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIva
            ' When the tabled parameter is set to a true value, both appearance codes are decoded
            ' from an_aspbeni on two lines. Otherwise only the first field is printed, as free
            ' text. A parameter value that Boolean.Parse cannot read throws, leaving the parcel
            ' and signature cells of this row undrawn.
            If ListaParametriPegasoWeb.ContainsKey("ASPETTOESTERIOREBENITABELLATO") AndAlso Boolean.Parse(ListaParametriPegasoWeb("ASPETTOESTERIOREBENITABELLATO")) Then
                ' Each code prints only when present. The line break between them is added even
                ' when the first code is blank, so the second code keeps its own line.
                If (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim <> "" Then
                    Testo.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True) & "").ToString)
                End If
                Testo.AddContent(Environment.NewLine)
                If (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim <> "" Then
                    Testo.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True) & "").ToString)
                End If
            Else
                ' Here the first appearance field is printed as stored and compared with an empty
                ' string without trimming. The second field is not printed in this branch.
                If (TestataFattura.AspettoEsterioreDeiBeni1 <> "") Then
                    Testo.AddContent(TestataFattura.AspettoEsterioreDeiBeni1)
                Else
                    Testo.AddContent(" ")
                End If
            End If

            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIva
            ' The parcel count uses the quantity decimals, like the piece count.
            If TestataFattura.Colli > 0 Then
                Testo.AddContent(TestataFattura.Colli.ToString("N" & NumeroDecimaliQta))
            Else
                Testo.AddContent(" ")
            End If

            Cella = RigaContainer.AddCell
            Testo = Cella.AddText
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleIva
            Testo.AddContent(" ")
        Catch ex As Exception
            ' A failure in the totals is logged here. Rows already added stay and later rows are
            ' not drawn, and GeneraStampa still publishes the document.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#End Region

#End Region

#End Region

End Class
