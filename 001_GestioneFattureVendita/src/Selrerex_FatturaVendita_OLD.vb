' Builds an A4 PDF of one sales invoice or credit note and returns the encrypted path of the
' published file, or an empty string when generation fails. GeneraStampa opens the company and
' system ODBC connections and loads the invoice header and its holder into fields. PDF then picks
' a label dictionary, adds the repeating page header and footer, and fills a single container
' through the chain of PDF_Body_* methods. Every one of those methods reads the shared header,
' holder, dictionary and decimal settings, so PDF only works after GeneraStampa has loaded them.
' While the row printer prints lines, it sums taxable amounts per VAT code into a Hashtable, which
' the footer then turns into the VAT summary, the instalments and the grand total.
Imports Siberix.Report
Imports Graphics = Siberix.Graphics
Imports Brushes = Siberix.Graphics.Brushes
Imports PWKernel
Imports TelnoVan.TelnoVan
Public Class Selrerex_FatturaVendita_OLD
    ''' <summary>
    ''' Login is passed to every helper constructor. It supplies both ODBC connection strings, and
    ''' its user name is written next to almost every logged exception.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Shared helper used for code lookups (GetCodeValue), label dictionaries, date checks, temp
    ''' paths, path encryption and exception logging. Any step that can fail reports through
    ''' LogRecord on this object.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label dictionary chosen in PDF from the holder's nation. Every label lookup in this class
    ''' tests ContainsKey first and prints the raw key when the entry is missing, so a missing
    ''' translation shows up as its key instead of raising an error. It stays Nothing until PDF
    ''' runs, so the body methods must not be called before it.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Location handed to Utility.GetDictionary together with the language code "it" or "en" and
    ''' the "application" scope.
    ''' </summary>
    Private IndirizzoDictionary As String
    ''' <summary>
    ''' The helper objects are built once in the constructor from the same login. A few methods
    ''' build local instances of FunzioniProdotti, FunzioniElementi or FunzioniDistintaBase instead
    ''' of using these fields.
    ''' </summary>
    Private FunzioniFattureVendita As FunzioniFattureVendita
    Private FunzioniElementi As FunzioniElementi
    Private FunzioniProdotti As FunzioniProdotti
    Private FunzioniDDTVendita As FunzioniDDTVendita
    Private FunzioniModalitaPagamento As FunzioniModalitaPagamento
    Private FunzioniPegasoWeb As FunzioniPegasoWeb
    Private FunzioniScadenziari As FunzioniScadenziari
    Private FunzioniLingue As FunzioniLingue
    ''' <summary>
    ''' Font family for the page footer, the weights/volumes box and the totals area. The header and
    ''' the row sections name "Arial" directly, so changing this value only restyles those footer
    ''' parts.
    ''' </summary>
    Private Carattere As String = "arial"

    ''' <summary>
    ''' Oggetto che contiene i dati principali della fattura
    ''' </summary>
    Private TestataFattura As FunzioniFattureVendita.TestataFatturaVendita
    ''' <summary>
    ''' Oggetto che contiene l'anagrafica dell'intestatario della fattura
    ''' </summary>
    Private Intestatario As FunzioniElementi.AnagraficaElementi
    ''' <summary>
    ''' Variabile per gestire il numero di posizioni decimali dei valori (prezzo, prezzonetto, totaleriga)
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    ''' <summary>
    ''' Variabile per gestire il numero di posizioni decimali della quantita'
    ''' </summary>
    Private NumeroDecimaliQuantita As Integer
    ''' <summary>
    ''' Variabile per gestire il numero di posizioni decimali degli sconti
    ''' </summary>
    Private NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' Variabile per gestire il numero di posizioni decimali del totale del documento
    ''' </summary>
    Private NumeroDecimaliTotali As Integer
    ''' <summary>
    ''' Variabile per indicare se l'intestatario è soggetto a IVA intracomunitaria
    ''' </summary>
    Private isIntestatrioUE As Boolean
    ''' <summary>
    ''' Oggetto che contiene la lista dei parametri passati alla DLL
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)

    ''' <summary>
    ''' Needs a non-Nothing ListaParametriValue, because the constructor calls ContainsKey on it
    ''' directly. The constructor has no Try block, so a non-numeric decimal setting makes
    ''' Integer.Parse throw out of New and no object is created.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal ListaParametriValue As Dictionary(Of String, String))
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
        FunzioniLingue = New FunzioniLingue(Login)
        ListaParametri = ListaParametriValue

        ' Each decimal setting starts at 2. It is replaced only when its key is present and its
        ' value is not blank after trimming; String.Concat with "" turns a Nothing value into ""
        ' before the test. For example, NUMERODECIMALIQUANTITA = "3" prints a quantity of 5 as
        ' 5.000, and a blank value keeps 5.00.
        NumeroDecimaliValori = 2
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso String.Concat(ListaParametri("NUMERODECIMALIVALORI"), "").Trim() <> "" Then
            NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
        End If
        NumeroDecimaliQuantita = 2
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso String.Concat(ListaParametri("NUMERODECIMALIQUANTITA"), "").Trim() <> "" Then
            NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
        End If
        NumeroDecimaliSconti = 2
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso String.Concat(ListaParametri("NUMERODECIMALISCONTI"), "").Trim() <> "" Then
            NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
        End If
        ' The document-total precision is always 2 and is not read from the parameter list. It is
        ' used for the net line amounts and for the VAT summary totals.
        NumeroDecimaliTotali = 2
    End Sub

    ''' <summary>
    ''' One line of the VAT summary: the code with its description text, the summed taxable amount,
    ''' and the tax already rounded to two places. TotaleFattura builds these and StampaCellaIva
    ''' prints them.
    ''' </summary>
    Private Structure DescIvaImponibileImposto
        Public Desc As String
        Public Imponibile As Decimal
        Public Imposta As Decimal
    End Structure
#Region " PDF "
    ''' <summary>
    ''' Returns Utility.CryptData of the published file path, or "" if any step up to publishing
    ''' throws, so callers must treat an empty result as failure. The invoice key must match an
    ''' existing header, because a non-positive Chiave aborts with the message
    ''' "er_RecuperaTestataFatturaVendita".
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' Two connections are needed. DBData points at the company database (invoice, rows,
        ' tables), and DBSys points at the system database (page header, company bank accounts).
        Dim DBData As New Odbc.OdbcConnection
        Dim DBSys As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            ' TestataFattura and Intestatario are stored in fields instead of being passed along,
            ' because every PDF_* method reads them. They must be assigned before PDF is called.
            TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

            ' The holder is loaded from the original holder code using the
            ' PrimaSpedizioneDelGruppo address mode. The header section later prints the first
            ' entry of Intestatario.Indirizzi as the billing address. A blank Codice is treated as
            ' "not found" and aborts the whole print.
            Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.PrimaSpedizioneDelGruppo, False, True, False, False, False)
            If String.Concat(Intestatario.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            isIntestatrioUE = False
            ' Reads the UE field of the an_nazioni row for the holder's nation. The flag accepts
            ' either a boolean text or a number: "True" gives True, "1" or "2.5" give True, "0"
            ' gives False, and anything else (including "") leaves the False default.
            Dim ValoreUE As String = (Utility.GetCodeValue(DBData, "an_nazioni", Intestatario.Nazione, "CODICE", "UE", False, Nothing, "", -1) & "").Trim
            Dim FlagUE As Boolean
            If Boolean.TryParse(ValoreUE, FlagUE) Then
                isIntestatrioUE = FlagUE
            ElseIf IsNumeric(ValoreUE) Then
                isIntestatrioUE = CDbl(ValoreUE) <> 0
            End If
            ' The file name is "FTV_" + number + "_" + the yyyyMMdd integer date, passed through
            ' ValidateString with the Documento match type, + ".pdf". Two prints of the same
            ' invoice therefore target the same file name in the temp folder.
            Dim NomeFile As String = String.Concat("FTV_", Utility.ValidateString(String.Concat(TestataFattura.NumeroFattura, "_", CStr(TestataFattura.DataFattura)), TelnoVan.TelnoVan.MatchType.Documento), ".pdf")
            Dim Percorso As String = String.Concat(Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathTempVolatile, "GENERIC", "", "", 0, ""), NomeFile)
            ' A fresh Report is created per call. PDF adds exactly one section to it, and Publish
            ' writes the PDF to Percorso.
            Dim Report As New Siberix.Report.Report
            ' PDF catches and logs its own exceptions, so a failure while building the layout does
            ' not reach this Try. Publish still runs on whatever was built, and the encrypted path
            ' is still returned.
            PDF(DBData, DBSys, Report)
            Report.Publish(Percorso, FileFormat.PDF)
            ' The connections are closed explicitly on success. The Finally block closes them
            ' again only if they are still open, which covers the exception path as well.
            DBData.Close()
            DBSys.Close()
            Return Utility.CryptData(Percorso)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Genera il documento da convertire in PDF
    ''' </summary>
    ''' <param name="DBData">Connessione verso il database aziendale</param>
    ''' <param name="DBsys">Connessione verso il database di sistema</param>
    ''' <param name="Report">Documento che verra' elaborato</param>
    Public Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef DBsys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report)
        Try
            ' The dictionary language is Italian for nation 0 (marked in the trailing comment as
            ' use by the distributor) or nation code 82, and English for every other nation. The
            ' same code 82 also drives the footer notice and the description-language fallback for
            ' article rows.
            If Intestatario.Nazione = 0 OrElse Intestatario.Nazione = 82 Then 'zero = Utilizzo da parte del distributore
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            End If

            ' A single A4 portrait section holds the whole document. Page header, footer and body
            ' container all belong to it, so page numbering covers the entire print.
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection()
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait
            ' The page header is drawn by PWKernel.Report using the system connection, with an
            ' empty string and 0 as its remaining arguments.
            Dim Header As New PWKernel.Report(Login)
            Header.Selrerex_Header_V_SX(Section, DBsys, "", 0)

            'FOOTER
            PDF_Footer(Section)

            'BODY
            Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            ' The body receives both connections. The company connection is used for invoice data
            ' and lookups, and the system connection only for the bank account in the header
            ' block.
            PDF_Body(DBData, DBsys, Container)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#Region " Footer "
    ''' <summary>
    ''' Genera il footer della pagina stampata
    ''' </summary>
    ''' <param name="Section">Sezione di destinazione della stampa</param>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            ' An 8-point style in the Carattere family is shared by the notice text and the page
            ' numbering.
            Dim Style As Text.Style = New Text.Style(New Graphics.Font(Carattere, 8), Brushes.Black)
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            ' Repeat makes the 20-unit-high footer appear on every page of the section.
            Footer.Repeat = True
            Footer.Height = 20

            ' The footer table is fixed at 575 units wide, unlike the body tables, which use
            ' relative widths.
            Dim Tabella As Siberix.Report.Table.ITable = Footer.AddTable(10, 0)
            Tabella.Width = New FixedWidth(575)

            ' The notice appears only for holders with nation code 82 and only when the invoice
            ' date, compared as a yyyyMMdd integer, is on or after the fixed threshold in the
            ' condition. Otherwise the table stays empty and only the page numbering is shown.
            If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
                Dim Riga As Siberix.Report.Table.IRow = Tabella.AddRow
                Dim Cella As Siberix.Report.Table.ICell = Riga.AddCell
                Cella.Width = New RelativeWidth(80)
                Dim StampaIntelligenzaArtificiale As Siberix.Report.Text.IText = Cella.AddText
                StampaIntelligenzaArtificiale.Alignment.Horizontal = Alignment.Left
                StampaIntelligenzaArtificiale.Alignment.Vertical = Alignment.Bottom
                StampaIntelligenzaArtificiale.Style = Style
                StampaIntelligenzaArtificiale.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If

            Dim PageNumbering As New Siberix.Report.Section.PageNumbering
            ' {0} is filled with the current page and {1} with the total page count, giving text
            ' such as "Pagina 2 di 3". The template is fixed Italian text and is not taken from
            ' Language.
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = Style
            PageNumbering.OffsetY = -3
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False
            Section.PageNumbering = PageNumbering
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " Body "
    ''' <summary>
    ''' Genera il corpo della pagina stampata
    ''' </summary>
    ''' <param name="DBData">Connessione verso il database aziendale</param>
    ''' <param name="Container">Sezione di destinazione della stampa</param>
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal Container As IContainer)
        Try

            ' One full-width table with 20-unit top and side spacing and 5-unit bottom spacing
            ' holds both the data block and the footer block.
            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable()
            TablePrincipale.Width = New RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' Keyed by VAT code, with a Decimal running total of the line net amounts as the
            ' value. PDF_Body_Dati must run first to fill it, because PDF_Body_TabellaFooter reads
            ' it to build the VAT summary, the total tax and the computed instalments.
            Dim ListaImponibili As New Hashtable

            'Dati generici
            PDF_Body_Dati(DBData, DBSys, TablePrincipale, ListaImponibili)

            ''Footer Tabella Principale
            PDF_Body_TabellaFooter(DBData, TablePrincipale, ListaImponibili)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#Region " Dati "
    ''' <summary>
    ''' Genera i dati della testata di fattura
    ''' </summary>
    ''' <param name="DBData">Connessione verso il database aziendale</param>
    Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByRef ListaImponibili As Hashtable)
        Try
            ' The data block is a single row and cell holding TableDati. The invoice heading goes
            ' into TableDati's header, and the line-item table becomes a row of TableDati, so the
            ' heading repeats above the lines on each new page.
            Dim RowDati As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim CellDati As Siberix.Report.Table.ICell = RowDati.AddCell

            'Dati dell'intestazione
            Dim TableDati As Siberix.Report.Table.ITable = CellDati.AddTable
            TableDati.Spacings.All = 0
            ' The heading must be built before the line rows, because it configures
            ' TableDati.Header, which the row method then fills beneath.
            PDF_Body_Dati_Intestazione(DBData, DBSys, TableDati)

            'Righe del documento
            PDF_Body_Dati_RigheDoc(DBData, TableDati, ListaImponibili)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#Region " Dati Intestazione "
    ''' <summary>
    ''' Genera la sezione con i dati di intestazione della fattura
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            ' The style names do not match the sizes used: Style14B is 11-point bold, Style14Bold
            ' and Style14 are 8-point, and Style8 is 5-point, which serves as the small caption
            ' size for field labels.
            Dim Style14B As New Text.Style(New Graphics.Font("Arial", 11, Graphics.FontStyle.Bold), Brushes.Black)
            Dim Style14Bold As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Bold), Brushes.Black)
            Dim Style14 As New Text.Style(New Graphics.Font("Arial", 8), Brushes.Black)
            Dim Style8 As New Text.Style(New Graphics.Font("Arial", 5), Brushes.Black)

            ' TipoDocumento is reused as scratch text throughout the method: for the title, then
            ' the causale description, then the payment description, then the contact line.
            Dim TipoDocumento As String

            'header della tabella per poterla ripetere ad ogni break di pagina
            Dim HeaderPrincipale As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeating the header reprints the whole heading block (title, date, causale,
            ' addresses, customer, payment, bank) at the top of every page the table spans.
            HeaderPrincipale.Repeat = True
            Dim RowTitle As Siberix.Report.Table.IRow
            Dim CellTitle As Siberix.Report.Table.ICell
            Dim CellHeader As Siberix.Report.Table.ICell = HeaderPrincipale.AddCell
            ' TIPOCAUSALE of the an_causaliven row for the invoice's causale. The value "N" marks
            ' a credit note; TotaleFattura repeats the same lookup to decide the sign of the
            ' instalment amounts.
            Dim Causale As String = CStr(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & "")
            Dim TableTitle As Siberix.Report.Table.ITable = CellHeader.AddTable
            ' The first row of TableTitle gets an empty cell and works as a spacer above the title
            ' row.
            RowTitle = TableTitle.AddRow
            CellTitle = RowTitle.AddCell

            TipoDocumento = ""
            'Riga Titolo
            RowTitle = TableTitle.AddRow
            CellTitle = RowTitle.AddCell
            CellTitle.Width = New RelativeWidth(100)
            CellTitle.Alignment.Vertical = Alignment.Bottom
            Dim Intestazione As Siberix.Report.Text.IText = CellTitle.AddText
            Intestazione.Spacings.Bottom = 3
            Intestazione.Alignment.Horizontal = Alignment.Right
            Intestazione.Style = Style14B
            ' Title selection: causale type "N" gives the credit note label, otherwise a
            ' PreFattura header gives the pro-forma label, otherwise the plain invoice label. The
            ' label is upper-cased when found and printed as the raw key when missing. The invoice
            ' number is then appended, for example "<invoice label> 123".
            If Causale = "N" Then
                If Language.ContainsKey("gumm_notacredito") Then TipoDocumento = Language("gumm_notacredito").ToUpper Else TipoDocumento = "gumm_notacredito"
            Else
                If TestataFattura.PreFattura Then
                    If Language.ContainsKey("gumm_prefatturavendita") Then TipoDocumento = Language("gumm_prefatturavendita").ToUpper Else TipoDocumento = "gumm_prefatturavendita"
                Else
                    If Language.ContainsKey("gumm_fatturavendita") Then TipoDocumento = Language("gumm_fatturavendita").ToUpper Else TipoDocumento = "gumm_fatturavendita"
                End If
            End If
            TipoDocumento &= " " & TestataFattura.NumeroFattura
            Intestazione.AddContent(TipoDocumento)

            Dim TableInp As Siberix.Report.Table.ITable
            Dim RowInp As Siberix.Report.Table.IRow
            Dim CellInp As Siberix.Report.Table.ICell
            ' The third row of TableTitle is split 40/60. The left part holds the date and causale
            ' boxes, the right part holds the holder and shipping addresses.
            RowTitle = TableTitle.AddRow
            CellTitle = RowTitle.AddCell
            CellTitle.Width = New RelativeWidth(40)
            CellTitle.Alignment.Vertical = Alignment.Bottom
            TableInp = CellTitle.AddTable

            ' A blank first line inside the left box pushes the date and causale captions down, so
            ' they line up below the right-hand captions.
            RowInp = TableInp.AddRow
            CellInp = RowInp.AddCell
            CellInp.Width = New RelativeWidth(100)
            CellInp.Paddings.Left = 3

            Dim InputDataFattura As Siberix.Report.Text.IText = CellInp.AddText
            InputDataFattura.Spacings.Bottom = 3
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style14
            InputDataFattura.AddContent(" ")

            ' Caption row with 30/70 widths for the date and causale boxes. Captions use the small
            ' style and are upper-cased when the dictionary has them.
            RowInp = TableInp.AddRow
            CellInp = RowInp.AddCell
            CellInp.Paddings.Vertical = 2
            CellInp.Paddings.Horizontal = 3
            CellInp.Width = New RelativeWidth(30)
            CellInp.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellInp.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellInp.Borders.Top = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellInp.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style8
            If Language.ContainsKey("gumm_datafattura") Then InputDataFattura.AddContent(Language("gumm_datafattura").ToUpper) Else InputDataFattura.AddContent("gumm_datafattura")

            CellInp = RowInp.AddCell
            CellInp.Paddings.Vertical = 2
            CellInp.Paddings.Horizontal = 3
            CellInp.Width = New RelativeWidth(70)
            CellInp.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellInp.Borders.Top = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellInp.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style8
            If Language.ContainsKey("gumm_causale") Then InputDataFattura.AddContent(Language("gumm_causale").ToUpper) Else InputDataFattura.AddContent("gumm_causale")

            RowInp = TableInp.AddRow
            CellInp = RowInp.AddCell
            CellInp.Paddings.Vertical = 2
            CellInp.Paddings.Horizontal = 3
            CellInp.Width = New RelativeWidth(30)
            CellInp.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellInp.Borders.Right = New Border(Graphics.Pens.LightGray)

            InputDataFattura = CellInp.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style14
            ' DataFattura is a yyyyMMdd integer, reformatted as dd/MM/yyyy. A value rejected by
            ' Utility.IsDate prints a single space so the cell keeps its height.
            If Utility.IsDate(CStr(TestataFattura.DataFattura)) Then InputDataFattura.AddContent(Date.ParseExact(CStr(TestataFattura.DataFattura), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")) Else InputDataFattura.AddContent(" ")


            CellInp = RowInp.AddCell
            CellInp.Paddings.Vertical = 2
            CellInp.Paddings.Horizontal = 3
            CellInp.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellInp.Width = New RelativeWidth(70)
            InputDataFattura = CellInp.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style14
            ' The causale text is the holder-language description from CalcolaDescrizioneInLingua.
            ' When that is blank, it falls back to the DESCRIZIONE field of an_causaliven. A blank
            ' causale code prints a single space.
            If String.Concat(TestataFattura.Causale, "").Trim <> "" Then
                TipoDocumento = String.Concat(FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_causaliven", TestataFattura.Causale, Intestatario.Lingua, True), "").Trim
                If TipoDocumento <> "" Then
                    InputDataFattura.AddContent(TipoDocumento)
                Else
                    InputDataFattura.AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
                End If
            Else
                InputDataFattura.AddContent(" ")
            End If

            ' The right part has its own nested table split 50/50, holding the holder and shipping
            ' address captions and then their text.
            CellTitle = RowTitle.AddCell
            CellTitle.Width = New RelativeWidth(60)
            TableInp = CellTitle.AddTable
            RowInp = TableInp.AddRow
            CellInp = RowInp.AddCell
            CellInp.Paddings.Vertical = 2
            CellInp.Paddings.Horizontal = 3
            CellInp.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellInp.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellInp.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellInp.Width = New RelativeWidth(50)
            InputDataFattura = CellInp.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style8
            If Language.ContainsKey("gumm_intestatario") Then InputDataFattura.AddContent(Language("gumm_intestatario").ToUpper) Else InputDataFattura.AddContent("gumm_intestatario")
            CellInp = RowInp.AddCell
            CellInp.Paddings.Vertical = 2
            CellInp.Paddings.Horizontal = 3
            CellInp.Width = New RelativeWidth(50)
            CellInp.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellInp.Borders.Top = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellInp.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style8
            If Language.ContainsKey("gumm_indirizzospedizione") Then InputDataFattura.AddContent(Language("gumm_indirizzospedizione").ToUpper) Else InputDataFattura.AddContent("gumm_indirizzospedizione")

            RowInp = TableInp.AddRow
            CellInp = RowInp.AddCell
            CellInp.Paddings.Vertical = 2
            CellInp.Paddings.Horizontal = 5
            CellInp.Width = New RelativeWidth(50)
            CellInp.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellInp.Borders.Left = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellInp.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style14
            ' The billing address block has four lines: business name; street and number;
            ' postcode, place and province; nation description from an_nazioni. All of them come
            ' from the first entry of Intestatario.Indirizzi.
            Dim Indirizzo As FunzioniElementi.AnagraficaIndirizzo = If(Intestatario.Indirizzi.Count > 0, Intestatario.Indirizzi(0), Nothing)
            Dim IndirizzoIntestestario As String = Intestatario.RagioneSociale & Environment.NewLine _
                                                 & Indirizzo.Via & ", " & Indirizzo.Civico

            IndirizzoIntestestario &= Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia

            IndirizzoIntestestario &= Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString

            InputDataFattura.AddContent(IndirizzoIntestestario)

            CellInp = RowInp.AddCell
            CellInp.Paddings.Vertical = 2
            CellInp.Paddings.Horizontal = 5
            CellInp.Width = New RelativeWidth(50)
            CellInp.Borders.Right = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellInp.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style14
            ' The shipping block is filled only when the header points at a shipping address key
            ' above zero. It reuses the holder's business name as its first line, followed by the
            ' same street, town and nation lines taken from the fetched address.
            If TestataFattura.IndirizzoClieSped > 0 Then
                Dim IndSped As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                Dim IndirizzoSpedizione As String = Intestatario.RagioneSociale

                IndirizzoSpedizione &= Environment.NewLine & IndSped.Via & ", " & IndSped.Civico
                IndirizzoSpedizione &= Environment.NewLine & IndSped.CAP & " " & IndSped.Localita & " " & IndSped.Provincia
                IndirizzoSpedizione &= Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", IndSped.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
                InputDataFattura.AddContent(IndirizzoSpedizione)
            Else
                InputDataFattura.AddContent(" ")
            End If

            'Inserisco riga successiva per intestatario e modalità di pagamento
            TableTitle = CellHeader.AddTable

            'Riga Titoli Intestatario
            RowTitle = TableTitle.AddRow

            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(20)
            CellTitle.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style8
            If Language.ContainsKey("gumm_cliente") Then InputDataFattura.AddContent(Language("gumm_cliente").ToUpper) Else InputDataFattura.AddContent("gumm_cliente")

            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(40)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Top = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style8
            If Language.ContainsKey("gumm_modalitapagamento") Then InputDataFattura.AddContent(Language("gumm_modalitapagamento").ToUpper) Else InputDataFattura.AddContent("gumm_modalitapagamento")


            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(40)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Top = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style8
            If Language.ContainsKey("gumm_contattorif") Then InputDataFattura.AddContent(Language("gumm_contattorif").ToUpper) Else InputDataFattura.AddContent("gumm_contattorif")

            'Riga Intestatario e modalità pagamento
            RowTitle = TableTitle.AddRow

            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(20)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style14
            ' The customer column prints the holder code from the header (IntestatarioOriginale),
            ' not the holder's name.
            InputDataFattura.AddContent(TestataFattura.IntestatarioOriginale)

            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(40)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style14
            ' Payment terms use the same two-step text as the causale: first the holder-language
            ' description of the an_modpag code, then its DESCRIZIONE field, and a single space
            ' when the header has no payment code.
            If String.Concat(TestataFattura.ModalitaPagamento, "").Trim <> "" Then
                TipoDocumento = String.Concat(FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modpag", TestataFattura.ModalitaPagamento, Intestatario.Lingua, True), "").Trim
                If TipoDocumento <> "" Then
                    InputDataFattura.AddContent(TipoDocumento)
                Else
                    InputDataFattura.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
                End If
            Else
                InputDataFattura.AddContent(" ")
            End If

            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(40)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Right = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style14
            ' The billing contact is preferred, and the shipping contact is used only when there
            ' is no billing contact. A referenced contact that cannot be loaded (Codice <= 0)
            ' throws. The Catch below logs it, and the bank, VAT-number and fiscal-code rows that
            ' follow are not drawn.
            If TestataFattura.ContattoRifFatturazione > 0 Then
                Dim ContattoRiferimento As FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBData, CStr(TestataFattura.ContattoRifFatturazione))
                If ContattoRiferimento.Codice <= 0 Then
                    Throw New Exception("er_TestataFattura.ContattoRifFatturazione")
                Else
                    InputDataFattura = CellTitle.AddText
                    InputDataFattura.Alignment.Horizontal = Alignment.Left
                    InputDataFattura.Style = Style14Bold
                    TipoDocumento = ContattoRiferimento.Descrizione
                    ' The contact text is the description, followed by " - Tel: " and " - Fax: "
                    ' parts only when those fields are not blank. For example, "Sales office -
                    ' Tel: 0123" when no fax is stored.
                    If String.Concat(ContattoRiferimento.Telefono, "").Trim <> "" Then TipoDocumento &= " - Tel: " & ContattoRiferimento.Telefono
                    If String.Concat(ContattoRiferimento.Fax, "").Trim <> "" Then TipoDocumento &= " - Fax: " & ContattoRiferimento.Fax
                    InputDataFattura.AddContent(TipoDocumento)
                End If
            ElseIf TestataFattura.ContattoRiFSpedizione > 0 Then
                Dim ContattoRiferimento As FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBData, CStr(TestataFattura.ContattoRiFSpedizione))
                If ContattoRiferimento.Codice <= 0 Then
                    Throw New Exception("er_TestataFattura.ContattoRiFSpedizione")
                Else
                    InputDataFattura = CellTitle.AddText
                    InputDataFattura.Alignment.Horizontal = Alignment.Left
                    InputDataFattura.Style = Style14Bold
                    TipoDocumento = ContattoRiferimento.Descrizione
                    If String.Concat(ContattoRiferimento.Telefono, "").Trim <> "" Then TipoDocumento &= " - Tel: " & ContattoRiferimento.Telefono
                    If String.Concat(ContattoRiferimento.Fax, "").Trim <> "" Then TipoDocumento &= " - Fax: " & ContattoRiferimento.Fax
                    InputDataFattura.AddContent(TipoDocumento)
                End If
            End If

            'Terza riga di intestatario
            RowTitle = TableTitle.AddRow
            ' Third block of the heading: captions for bank, VAT number and fiscal code in a
            ' 70/15/15 split, followed by a value row whose bottom border closes the heading
            ' frame.
            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(70)
            CellTitle.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style8
            If Language.ContainsKey("gumm_banca") Then InputDataFattura.AddContent(Language("gumm_banca").ToUpper) Else InputDataFattura.AddContent("gumm_banca")
            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(15)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Top = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style8
            If Language.ContainsKey("gumm_partitaiva") Then InputDataFattura.AddContent(Language("gumm_partitaiva").ToUpper) Else InputDataFattura.AddContent("gumm_partitaiva")
            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(15)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Top = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style8
            If Language.ContainsKey("gumm_codicefiscale") Then InputDataFattura.AddContent(Language("gumm_codicefiscale").ToUpper) Else InputDataFattura.AddContent("gumm_codicefiscale")

            'Riga dati banca, partita iva e codice fiscale
            RowTitle = TableTitle.AddRow
            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(70)
            CellTitle.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Left
            InputDataFattura.Style = Style14
            ' The bank account is read from the system database using the header's BancaAppoggio
            ' code and printed as "IBAN: ... - BANCA: ...". A code that returns no bank throws
            ' "er_prelevabancaappoggio", which ends the heading before the VAT-number and
            ' fiscal-code cells are added.
            If TestataFattura.BancaAppoggio <> "" Then
                Dim BancaApp As FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(DBSys, TestataFattura.BancaAppoggio)
                If BancaApp.CodiceBanca = "" Then Throw New Exception("er_prelevabancaappoggio")
                InputDataFattura.AddContent("IBAN: " & BancaApp.Iban & " - BANCA: " & BancaApp.Descrizione)
            End If
            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(15)
            CellTitle.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Center
            InputDataFattura.Style = Style14
            ' A VAT number that is empty or exactly "0" prints a single space, and the fiscal code
            ' below follows the same rule.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                InputDataFattura.AddContent(Intestatario.PartitaIVA)
            Else
                InputDataFattura.AddContent(" ")
            End If
            CellTitle = RowTitle.AddCell
            CellTitle.Paddings.Vertical = 2
            CellTitle.Paddings.Horizontal = 3
            CellTitle.Width = New RelativeWidth(15)
            CellTitle.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellTitle.Borders.Left = New Border(Graphics.Pens.LightGray)
            InputDataFattura = CellTitle.AddText
            InputDataFattura.Alignment.Horizontal = Alignment.Center
            InputDataFattura.Style = Style14
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                InputDataFattura.AddContent(Intestatario.CodiceFiscale)
            Else
                InputDataFattura.AddContent(" ")
            End If



        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " Dati RigheDoc "
    ''' <summary>
    ''' Genera le righe di tabella dei dettagli
    ''' </summary>
    ''' <param name="DBData">Connessione verso il database aziendale</param>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByRef ListaImponibili As Hashtable)
        Try
            ' The line items sit in their own table, nested in a new row of TableDati, with 3-unit
            ' vertical spacing and a light top border.
            Dim RowDati As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim CellDati As Siberix.Report.Table.ICell = RowDati.AddCell
            Dim TableDati As Siberix.Report.Table.ITable = CellDati.AddTable
            TableDati.Spacings.Vertical = 3
            TableDati.Borders.Top = New Border(Graphics.Pens.LightGray)
            ' Order matters here. The column header must be configured before any rows, the rows
            ' and notes follow, the divider is set on the same table, and a closing row is
            ' appended last.
            PDF_Body_Dati_RigheDoc_Header(TableDati)
            PDF_Body_DatiDoc_RigheDoc_Dati(DBData, TableDati, ListaImponibili)
            'Stampo il divider, serve a dare l'effetto che la tabella continua su un'altra pagina
            PDF_Body_DatiDoc_Divider(DBData, TableDati)


            ' The closing row has the same seven cells and relative widths as every line row
            ' (50/5/10/10/10/10/5), each with right and bottom borders, so the column lines close
            ' off at the end of the table.
            Dim RowFinale As Siberix.Report.Table.IRow
            Dim CellFinale As Siberix.Report.Table.ICell
            RowFinale = TableDati.AddRow
            CellFinale = RowFinale.AddCell
            CellFinale.Width = New RelativeWidth(50)
            CellFinale.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellFinale.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellFinale.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            ' The first closing cell holds a group with a stretcher whose Clearance is 95.
            Dim FooterGroup As Siberix.Report.IGroup = CellFinale.AddGroup
            Dim FooterStretcher As IStretcher = FooterGroup.AddStretcher
            FooterStretcher.Clearance = 95

            CellFinale = RowFinale.AddCell
            CellFinale.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellFinale.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellFinale.Width = New RelativeWidth(5)

            CellFinale = RowFinale.AddCell
            CellFinale.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellFinale.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellFinale.Width = New RelativeWidth(10)

            CellFinale = RowFinale.AddCell
            CellFinale.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellFinale.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellFinale.Width = New RelativeWidth(10)

            CellFinale = RowFinale.AddCell
            CellFinale.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellFinale.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellFinale.Width = New RelativeWidth(10)

            CellFinale = RowFinale.AddCell
            CellFinale.Width = New RelativeWidth(10)
            CellFinale.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellFinale.Borders.Right = New Border(Graphics.Pens.LightGray)

            CellFinale = RowFinale.AddCell
            CellFinale.Width = New RelativeWidth(5)
            CellFinale.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellFinale.Borders.Right = New Border(Graphics.Pens.LightGray)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            ' The column titles use 8-point bold on a light cyan background. Unlike the heading
            ' captions, they are printed as found in the dictionary, without upper-casing.
            Dim StyleTestataOrizzontale As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Bold), Brushes.Black)
            Dim BackColor As New Graphics.SolidColorBrush(New Graphics.Color(System.Drawing.Color.LightCyan))


            'header della tabella per poterla ripetere ad ogni break di pagina
            Dim HeaderPrincipale As Siberix.Report.Table.IHeader = TablePrincipale.Header
            HeaderPrincipale.Repeat = True
            Dim CellTitle As Siberix.Report.Table.ICell
            'ripeto già aperta la prima riga che contiene i titoli
            CellTitle = HeaderPrincipale.AddCell
            Dim TableTitle As Siberix.Report.Table.ITable = CellTitle.AddTable
            TableTitle.Spacings.All = 0
            Dim RowTitle As Siberix.Report.Table.IRow
            RowTitle = TableTitle.AddRow
            Dim NewCell As Siberix.Report.Table.ICell
            'prima  colonna inserita per mantenere le linee orizzontali della colonna
            NewCell = RowTitle.AddCell
            NewCell.Background.Brush = BackColor
            NewCell.Width = New RelativeWidth(50)
            NewCell.Borders.Right = New Border(Graphics.Pens.LightGray)
            NewCell.Borders.Left = New Border(Graphics.Pens.LightGray)
            NewCell.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            NewCell.Paddings.Vertical = 3
            NewCell.Paddings.Horizontal = 3
            NewCell.Alignment.Vertical = Alignment.Middle
            Dim Titolo As Siberix.Report.Text.IText = NewCell.AddText
            Titolo.Alignment.Horizontal = Alignment.Left
            Titolo.Style = StyleTestataOrizzontale
            If Language.ContainsKey("gumm_articolo") Then Titolo.AddContent(Language("gumm_articolo")) Else Titolo.AddContent("gumm_articolo")

            NewCell = RowTitle.AddCell
            NewCell.Background.Brush = BackColor
            NewCell.Borders.Right = New Border(Graphics.Pens.LightGray)
            NewCell.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            NewCell.Width = New RelativeWidth(5)
            NewCell.Paddings.Vertical = 3
            NewCell.Paddings.Horizontal = 3
            NewCell.Alignment.Vertical = Alignment.Middle
            Titolo = NewCell.AddText
            Titolo.Alignment.Horizontal = Alignment.Center
            Titolo.Style = StyleTestataOrizzontale
            If Language.ContainsKey("gumm_um") Then Titolo.AddContent(Language("gumm_um")) Else Titolo.AddContent("gumm_um")

            NewCell = RowTitle.AddCell
            NewCell.Background.Brush = BackColor
            NewCell.Borders.Right = New Border(Graphics.Pens.LightGray)
            NewCell.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            NewCell.Width = New RelativeWidth(10)
            NewCell.Paddings.Vertical = 3
            NewCell.Paddings.Horizontal = 3
            NewCell.Alignment.Vertical = Alignment.Middle
            Titolo = NewCell.AddText
            Titolo.Alignment.Horizontal = Alignment.Center
            Titolo.Style = StyleTestataOrizzontale
            If Language.ContainsKey("gumm_qta") Then Titolo.AddContent(Language("gumm_qta")) Else Titolo.AddContent("gumm_qta")

            NewCell = RowTitle.AddCell
            NewCell.Background.Brush = BackColor
            NewCell.Borders.Right = New Border(Graphics.Pens.LightGray)
            NewCell.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            NewCell.Width = New RelativeWidth(10)
            NewCell.Paddings.Vertical = 3
            NewCell.Paddings.Horizontal = 3
            NewCell.Alignment.Vertical = Alignment.Middle
            Titolo = NewCell.AddText
            Titolo.Alignment.Horizontal = Alignment.Center
            Titolo.Style = StyleTestataOrizzontale
            If Language.ContainsKey("gumm_prezzo") Then Titolo.AddContent(Language("gumm_prezzo")) Else Titolo.AddContent("gumm_prezzo")

            NewCell = RowTitle.AddCell
            NewCell.Background.Brush = BackColor
            NewCell.Borders.Right = New Border(Graphics.Pens.LightGray)
            NewCell.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            NewCell.Width = New RelativeWidth(10)
            NewCell.Paddings.Vertical = 3
            NewCell.Paddings.Horizontal = 3
            NewCell.Alignment.Vertical = Alignment.Middle
            Titolo = NewCell.AddText
            Titolo.Alignment.Horizontal = Alignment.Center
            Titolo.Style = StyleTestataOrizzontale
            If Language.ContainsKey("gumm_sconti") Then Titolo.AddContent(Language("gumm_sconti")) Else Titolo.AddContent("gumm_sconti")

            NewCell = RowTitle.AddCell
            NewCell.Background.Brush = BackColor
            NewCell.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            NewCell.Borders.Right = New Border(Graphics.Pens.LightGray)
            NewCell.Width = New RelativeWidth(10)
            NewCell.Paddings.Vertical = 3
            NewCell.Paddings.Horizontal = 3
            NewCell.Alignment.Vertical = Alignment.Middle
            Titolo = NewCell.AddText
            Titolo.Alignment.Horizontal = Alignment.Center
            Titolo.Style = StyleTestataOrizzontale
            If Language.ContainsKey("gumm_importonetto") Then Titolo.AddContent(Language("gumm_importonetto")) Else Titolo.AddContent("gumm_importonetto")

            NewCell = RowTitle.AddCell
            NewCell.Background.Brush = BackColor
            NewCell.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            NewCell.Borders.Right = New Border(Graphics.Pens.LightGray)
            NewCell.Width = New RelativeWidth(5)
            NewCell.Paddings.Vertical = 3
            NewCell.Paddings.Horizontal = 3
            NewCell.Alignment.Vertical = Alignment.Middle
            Titolo = NewCell.AddText
            Titolo.Alignment.Horizontal = Alignment.Center
            Titolo.Style = StyleTestataOrizzontale
            If Language.ContainsKey("gumm_iva") Then Titolo.AddContent(Language("gumm_iva")) Else Titolo.AddContent("gumm_iva")

            HeaderPrincipale.Repeat = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Genera le righe di tabella dei dettagli
    ''' </summary>
    ''' <param name="DBData">Connessione verso il database aziendale</param>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByRef ElencoImponibili As Hashtable)
        Try
            ' A local FunzioniProdotti instance is used in this method instead of the field with
            ' the same name.
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            'FONTS
            Dim FontDati As New Text.Style(New Graphics.Font("Arial", 8), Brushes.Black)
            Dim FontTestata As New Text.Style(New Graphics.Font("Arial", 10), Brushes.Black)
            Dim Commenti As FunzioniCommenti.Nota = Nothing

            Dim tipodoc As String
            Dim RowPrezziDescrizione As Siberix.Report.Table.IRow
            Dim CellDati As Siberix.Report.Table.ICell
            Dim testo As Siberix.Report.Text.IText
            tipodoc = ""

            'stampa il riferimento al ddt generato
            If String.Concat(TestataFattura.NumeroDDTRiferimento, "").Trim <> "" Then
                RowPrezziDescrizione = Table.AddRow
                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Width = New RelativeWidth(50)
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Middle
                testo = CellDati.AddText
                testo.Alignment.Horizontal = Alignment.Left
                testo.Style = FontDati
                If Language.ContainsKey("rifddt") Then tipodoc = Language("rifddt") Else tipodoc = "rifddt"
                tipodoc &= " " & String.Concat(TestataFattura.NumeroDDTRiferimento, "").Trim
                If TestataFattura.DataDDTRiferimento > 0 AndAlso Utility.IsDate(String.Concat(CStr(TestataFattura.DataDDTRiferimento), "").Trim) Then tipodoc &= " dt. " & Date.ParseExact(String.Concat(CStr(TestataFattura.DataDDTRiferimento), "").Trim, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                testo.AddContent(tipodoc)

                ' The six empty cells that follow only draw the right-hand borders, so the
                ' vertical column lines run through description-only rows. The same pattern recurs
                ' in every text-only row below.
                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(5)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New RelativeWidth(10)
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New RelativeWidth(5)
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)

            End If

            'STAMPA INTESTAZIONE DESCRIZIONE
            Dim ListaNote As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.InLingua, FunzioniCommenti.NoteDaRecuperare.NoteTestata)
            For Each Commenti In ListaNote
                If (Commenti.CampiCodice("POSIZIONE") & "").trim = "TESTATA" Then
                    RowPrezziDescrizione = Table.AddRow

                    'Prima Cella
                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Width = New RelativeWidth(50)
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Paddings.Horizontal = 3
                    CellDati.Alignment.Vertical = Alignment.Middle
                    testo = CellDati.AddText
                    testo.Alignment.Horizontal = Alignment.Left
                    testo.Style = FontDati
                    testo.AddContent(Commenti.Nota)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(5)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(10)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(10)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(10)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New RelativeWidth(10)
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New RelativeWidth(5)
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                End If
            Next

            'STAMPA RIGHE DI FATTURA
            Dim DescrizioneRiga As String = ""
            Dim Prodotto As FunzioniProdotti.Prodotto = Nothing
            ' The previous-reference trackers start at "" and 0. A first line with no references
            ' and date 0 therefore prints no reference row, while any other first line does.
            Dim RiferimentoPrecedente As String = ""
            Dim DataRiferimentoPrecedente As Integer = 0
            ' Lines are fetched with their notes in Originale mode. Each line can add up to four
            ' blocks in this order: a reference row, the line itself, its bill-of-materials
            ' components, and its flagged notes.
            Dim ListaRigheFattura As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Originale, "", "")
            Dim DescProd As FunzioniProdotti.DescrizioneProdotto
            Dim sconti As String
            Dim CodiceEsenzione As String
            For Each RigaFattura As FunzioniFattureVendita.RigaFattura In ListaRigheFattura
                'Stampo i riferimenti quando cambiano rispetto alla riga precedente
                If RigaFattura.Riferimenti <> RiferimentoPrecedente OrElse RigaFattura.DataRiferimenti <> DataRiferimentoPrecedente Then PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(Table, RigaFattura)
                RiferimentoPrecedente = RigaFattura.Riferimenti
                DataRiferimentoPrecedente = RigaFattura.DataRiferimenti
                Prodotto = Nothing
                DescrizioneRiga = ""
                ' Only Articolo lines look up the product. The others take the description stored
                ' on the line. If no language match leaves a description, the line description is
                ' used at the end for every type.
                Select Case RigaFattura.TipoRiga
                    Case TipoRigaCicloAttivo.Articolo
                        Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, True, True)
                        If Prodotto.DescrizioniInLingua IsNot Nothing AndAlso Prodotto.DescrizioniInLingua.Count > 0 Then
                            For Each DescProd In Prodotto.DescrizioniInLingua
                                ' The first description entry in the holder's language
                                ' (case-insensitive) of type Estesa or Breve wins. If the holder
                                ' has no language set, the first "EN" entry is used for nations
                                ' other than 82 and the first "IT" entry for nation 82, whichever
                                ' comes first in list order.
                                If DescProd.Lingua.ToLower = Intestatario.Lingua.ToLower AndAlso (DescProd.TipoDescrizione = FunzioniProdotti.TipoDesc.Estesa OrElse DescProd.TipoDescrizione = FunzioniProdotti.TipoDesc.Breve) Then
                                    DescrizioneRiga = DescProd.Valore
                                    Exit For
                                End If
                                If Intestatario.Lingua = "" Then
                                    If Intestatario.Nazione <> 82 Then
                                        If DescProd.Lingua = "EN" Then
                                            DescrizioneRiga = DescProd.Valore
                                            Exit For
                                        End If
                                    Else
                                        If DescProd.Lingua = "IT" Then
                                            DescrizioneRiga = DescProd.Valore
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Case TipoRigaCicloAttivo.ArticoloNonCodificato
                        DescrizioneRiga = RigaFattura.DescrizioneProdotto
                    Case TipoRigaCicloAttivo.Spesa, TipoRigaCicloAttivo.Descrittiva, TipoRigaCicloAttivo.Servizio
                        DescrizioneRiga = RigaFattura.DescrizioneProdotto
                End Select
                If (DescrizioneRiga & "").Trim = "" Then DescrizioneRiga = RigaFattura.DescrizioneProdotto

                RowPrezziDescrizione = Table.AddRow
                ' Article lines split the description area into a 15-wide code cell in 10-point
                ' type and a 35-wide description cell. Expense, descriptive and service lines use
                ' one 50-wide description cell. Either way the total is 50, matching the header.
                Select Case RigaFattura.TipoRiga
                    Case TipoRigaCicloAttivo.Articolo, TipoRigaCicloAttivo.ArticoloNonCodificato
                        CellDati = RowPrezziDescrizione.AddCell
                        CellDati.Width = New RelativeWidth(15)
                        CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
                        CellDati.Paddings.Vertical = 3
                        CellDati.Paddings.Horizontal = 3
                        CellDati.Alignment.Vertical = Alignment.Middle
                        testo = CellDati.AddText
                        testo.Alignment.Horizontal = Alignment.Left
                        testo.Style = FontTestata
                        testo.AddContent(RigaFattura.Prodotto)

                        CellDati = RowPrezziDescrizione.AddCell
                        CellDati.Width = New RelativeWidth(35)
                        CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                        CellDati.Paddings.Vertical = 3
                        CellDati.Paddings.Horizontal = 3
                        CellDati.Alignment.Vertical = Alignment.Middle
                        testo = CellDati.AddText
                        testo.Alignment.Horizontal = Alignment.Left
                        testo.Style = FontDati
                        testo.AddContent(DescrizioneRiga)
                    Case TipoRigaCicloAttivo.Spesa, TipoRigaCicloAttivo.Descrittiva, TipoRigaCicloAttivo.Servizio
                        CellDati = RowPrezziDescrizione.AddCell
                        CellDati.Width = New RelativeWidth(50)
                        CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
                        CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                        CellDati.Paddings.Vertical = 3
                        CellDati.Paddings.Horizontal = 3
                        CellDati.Alignment.Vertical = Alignment.Middle
                        testo = CellDati.AddText
                        testo.Alignment.Horizontal = Alignment.Left
                        testo.Style = FontDati
                        testo.AddContent(DescrizioneRiga)
                End Select

                'Unita' di misura
                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(5)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Middle
                ' Unit of measure and quantity are printed only for Articolo and Servizio lines.
                ' For other types the cells stay empty but keep their borders. The quantity uses
                ' the configured quantity decimals.
                If RigaFattura.TipoRiga = TipoRigaCicloAttivo.Articolo OrElse RigaFattura.TipoRiga = TipoRigaCicloAttivo.Servizio Then
                    testo = CellDati.AddText
                    testo.Alignment.Horizontal = Alignment.Center
                    testo.Style = FontDati
                    testo.AddContent(RigaFattura.UnitaMisura)
                End If

                'Quantita'
                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Middle
                If RigaFattura.TipoRiga = TipoRigaCicloAttivo.Articolo OrElse RigaFattura.TipoRiga = TipoRigaCicloAttivo.Servizio Then
                    testo = CellDati.AddText
                    testo.Alignment.Horizontal = Alignment.Right
                    testo.Style = FontDati
                    testo.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))
                End If

                'Prezzo
                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Middle
                ' The price is printed for every line type except Descrittiva, using the
                ' configured value decimals.
                If RigaFattura.TipoRiga <> TipoRigaCicloAttivo.Descrittiva Then
                    testo = CellDati.AddText
                    testo.Alignment.Horizontal = Alignment.Right
                    testo.Style = FontDati
                    testo.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
                End If

                'Sconti
                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Middle
                testo = CellDati.AddText
                testo.Alignment.Horizontal = Alignment.Right
                testo.Style = FontDati
                ' Non-zero discounts are joined with commas, each followed by "%". For example,
                ' Sconto1 = 10, Sconto2 = 0 and Sconto3 = 5 with two discount decimals give
                ' "10.00%,5.00%", with the separators of the current culture. With no discounts
                ' the cell prints "".
                sconti = ""
                If RigaFattura.Sconto1 <> 0 Then sconti &= RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
                If RigaFattura.Sconto2 <> 0 Then sconti &= If(sconti = "", "", ",") & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
                If RigaFattura.Sconto3 <> 0 Then sconti &= If(sconti = "", "", ",") & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
                testo.AddContent(sconti)

                'Importo netto
                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Width = New RelativeWidth(10)
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Middle
                testo = CellDati.AddText
                testo.Alignment.Horizontal = Alignment.Right
                testo.Style = FontDati
                ' For non-descriptive lines, a free-gift line shows the "omaggio" label. Otherwise
                ' the net amount VaTot is rounded to two places with Math.Round's default to-even
                ' rule and then formatted, so 12.345 prints as 12.34.
                If RigaFattura.TipoRiga <> TipoRigaCicloAttivo.Descrittiva Then
                    If RigaFattura.Omaggio Then
                        If Language.ContainsKey("omaggio") Then testo.AddContent(Language("omaggio")) Else testo.AddContent("omaggio")
                    Else
                        testo.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N" & NumeroDecimaliTotali))
                    End If
                End If

                'Iva
                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Width = New RelativeWidth(5)
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Middle
                testo = CellDati.AddText
                testo.Alignment.Horizontal = Alignment.Right
                testo.Style = FontDati
                CodiceEsenzione = ""
                ' The VAT column shows the ESENZIONE field of the an_assogiva row for the line's
                ' VAT code when that field is not blank, and the plain VAT code otherwise.
                If String.Concat(RigaFattura.CodiceIva, "").Trim <> "" Then CodiceEsenzione = CStr(Utility.GetCodeValue(DBData, "an_assogiva", RigaFattura.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1))
                If String.Concat(CodiceEsenzione, "").ToString.Trim <> "" Then
                    testo.AddContent(CodiceEsenzione)
                Else
                    testo.AddContent(RigaFattura.CodiceIva)
                End If

                'Accumulo gli imponibili per aliquota
                If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) Then
                    Dim ImponibileIva As Decimal = CDec(ElencoImponibili(RigaFattura.CodiceIva))
                    ImponibileIva += RigaFattura.VaTot
                    ElencoImponibili(RigaFattura.CodiceIva) = ImponibileIva
                ElseIf RigaFattura.CodiceIva <> "" Then
                    Dim NuovoImponibile As New Decimal
                    NuovoImponibile = RigaFattura.VaTot
                    ElencoImponibili.Add(RigaFattura.CodiceIva, NuovoImponibile)
                End If

                ' Component rows are printed only under Articolo lines. The flagged notes follow
                ' every line type.
                If RigaFattura.TipoRiga = TipoRigaCicloAttivo.Articolo Then PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, RigaFattura)
                PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)
            Next

            'STAMPA NOTE DI FONDO
            For Each Commenti In ListaNote
                If (Commenti.CampiCodice("POSIZIONE") & "").trim = "FONDO" Then
                    RowPrezziDescrizione = Table.AddRow
                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Width = New RelativeWidth(50)
                    CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Paddings.Horizontal = 3
                    CellDati.Alignment.Vertical = Alignment.Middle
                    testo = CellDati.AddText
                    testo.Alignment.Horizontal = Alignment.Left
                    testo.Style = FontDati
                    testo.AddContent(Commenti.Nota)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(5)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(10)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(10)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(10)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New RelativeWidth(10)

                    CellDati = RowPrezziDescrizione.AddCell
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New RelativeWidth(5)
                End If
            Next

            'STAMPA ACCONTI GIA' PAGATI
            Dim strSql As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            Dim cmd As New Odbc.OdbcCommand(strSql, DBData)
            Dim Adapter As New Odbc.OdbcDataAdapter(cmd)
            Dim dtAcconti As New DataTable
            Adapter.Fill(dtAcconti)
            Dim ListaAcconti As IEnumerator = dtAcconti.Rows.GetEnumerator
            While ListaAcconti.MoveNext
                RowPrezziDescrizione = Table.AddRow
                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Width = New RelativeWidth(50)
                CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Middle
                testo = CellDati.AddText
                testo.Alignment.Horizontal = Alignment.Left
                testo.Style = FontDati
                testo.AddContent("Già pagato con acconto in data " & Date.ParseExact(CStr(ListaAcconti.Current("DATA")), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(CStr(ListaAcconti.Current("VALORE"))).ToString("N"))

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(5)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New RelativeWidth(5)
            End While

            'STAMPA DICHIARAZIONE DI ESENZIONE
            Dim Esenzione As FunzioniElementi.DichiarazioneEsenzione = Nothing
            Dim Elementi As New FunzioniElementi(Login)
            If TestataFattura.EsenzioneIva > 0 Then
                Esenzione = Elementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            End If
            If Esenzione.Codice > 0 Then
                RowPrezziDescrizione = Table.AddRow
                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Width = New RelativeWidth(50)
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Middle
                testo = CellDati.AddText
                testo.Alignment.Horizontal = Alignment.Left
                testo.Style = FontDati
                testo.AddContent(Esenzione.Nota)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(5)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New RelativeWidth(10)
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)

                CellDati = RowPrezziDescrizione.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New RelativeWidth(5)
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints one italic row announcing the document references shared by the lines that follow.
    ''' The caller decides when to call it by comparing each line with the previous one.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
        Try
            Dim texto As String
            Dim FontPrezzi As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Italic), Brushes.Black)
            Dim RowPrezziDescrizione As Siberix.Report.Table.IRow
            Dim CellDati As Siberix.Report.Table.ICell
            Dim testo As Siberix.Report.Text.IText

            'Riga con i riferimenti alle righe
            RowPrezziDescrizione = Table.AddRow
            CellDati = RowPrezziDescrizione.AddCell
            CellDati.Width = New RelativeWidth(50)
            CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellDati.Paddings.Top = 8
            CellDati.Paddings.Bottom = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Alignment.Middle
            testo = CellDati.AddText
            testo.Alignment.Horizontal = Alignment.Left
            testo.Style = FontPrezzi
            texto = ""
            ' A missing "htpdoc_riferimenti" entry falls back to the literal "Riferimenti", not to
            ' the key. The text is the label, ": ", then the reference text, a space, and " del "
            ' with the dd/MM/yyyy date when the date is valid. With empty references only "label:
            ' " is printed.
            If Language.ContainsKey("htpdoc_riferimenti") Then
                texto = Language("htpdoc_riferimenti")
            Else
                texto = "Riferimenti"
            End If
            texto &= ": "
            If String.Concat(RigaFattura.Riferimenti, "").Trim <> "" Then
                texto &= RigaFattura.Riferimenti & ""
                texto &= " "
                If Utility.IsDate(CStr(RigaFattura.DataRiferimenti)) Then
                    texto &= " del " & Date.ParseExact(CStr(RigaFattura.DataRiferimenti), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            End If
            testo.AddContent(texto)

            ' Unlike the other filler rows, these six cells each hold a single-space text, keeping
            ' the row height and the column borders in italic style.
            CellDati = RowPrezziDescrizione.AddCell
            CellDati.Paddings.Vertical = 3
            CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellDati.Width = New RelativeWidth(5)
            testo = CellDati.AddText
            testo.Alignment.Horizontal = Alignment.Left
            testo.Style = FontPrezzi
            testo.AddContent(" ")

            CellDati = RowPrezziDescrizione.AddCell
            CellDati.Paddings.Vertical = 3
            CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellDati.Width = New RelativeWidth(10)
            testo = CellDati.AddText
            testo.Alignment.Horizontal = Alignment.Left
            testo.Style = FontPrezzi
            testo.AddContent(" ")

            CellDati = RowPrezziDescrizione.AddCell
            CellDati.Paddings.Vertical = 3
            CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellDati.Width = New RelativeWidth(10)
            testo = CellDati.AddText
            testo.Alignment.Horizontal = Alignment.Left
            testo.Style = FontPrezzi
            testo.AddContent(" ")

            CellDati = RowPrezziDescrizione.AddCell
            CellDati.Paddings.Vertical = 3
            CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellDati.Width = New RelativeWidth(10)
            testo = CellDati.AddText
            testo.Alignment.Horizontal = Alignment.Left
            testo.Style = FontPrezzi
            testo.AddContent(" ")

            CellDati = RowPrezziDescrizione.AddCell
            CellDati.Paddings.Vertical = 3
            CellDati.Width = New RelativeWidth(10)
            CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
            testo = CellDati.AddText
            testo.Alignment.Horizontal = Alignment.Left
            testo.Style = FontPrezzi
            testo.AddContent(" ")

            CellDati = RowPrezziDescrizione.AddCell
            CellDati.Paddings.Vertical = 3
            CellDati.Width = New RelativeWidth(5)
            CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
            testo = CellDati.AddText
            testo.Alignment.Horizontal = Alignment.Left
            testo.Style = FontPrezzi
            testo.AddContent(" ")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the line's own notes as indented rows in 7-point italic, directly under the line.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
        Try
            Dim FontPrezzi As New Text.Style(New Graphics.Font("Arial", 7, Graphics.FontStyle.Italic), Brushes.Black)
            Dim Commenti As FunzioniCommenti.Nota = Nothing
            Dim RowDatiDisegno As Siberix.Report.Table.IRow
            Dim CellDati As Siberix.Report.Table.ICell
            Dim testo As Siberix.Report.Text.IText

            For Each Commenti In RigaFattura.ListaNote
                ' Only notes whose RIPORTASUFATTURA field reads "true" after trimming, in any
                ' letter case, are printed.
                If (Commenti.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" Then
                    RowDatiDisegno = Table.AddRow
                    CellDati = RowDatiDisegno.AddCell
                    CellDati.Width = New RelativeWidth(50)
                    CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Paddings.Right = 3
                    CellDati.Paddings.Left = 8
                    CellDati.Alignment.Vertical = Alignment.Middle
                    testo = CellDati.AddText
                    testo.Alignment.Horizontal = Alignment.Left
                    testo.Style = FontPrezzi
                    ' AddRichContent is used instead of AddContent, so the note text goes through
                    ' the report library's rich-text handling rather than being printed literally.
                    testo.AddRichContent(Commenti.Nota)

                    CellDati = RowDatiDisegno.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(5)

                    CellDati = RowDatiDisegno.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(10)

                    CellDati = RowDatiDisegno.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(10)

                    CellDati = RowDatiDisegno.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Width = New RelativeWidth(10)

                    CellDati = RowDatiDisegno.AddCell
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New RelativeWidth(10)

                    CellDati = RowDatiDisegno.AddCell
                    CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New RelativeWidth(5)
                End If
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Lists the bill-of-materials components of an article line, with quantities scaled to the
    ''' invoiced quantity.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
        Try
            Dim FontPrezzi As New Text.Style(New Graphics.Font("Arial", 7, Graphics.FontStyle.Italic), Brushes.Black)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniDistintaBase As New FunzioniDistintaBase(Login)
            ' Children are fetched for the line's product, invoice date and holder code, with the
            ' last argument set to 1. An empty list prints nothing at all, not even the caption
            ' row.
            Dim Ingredienti As ArrayList = FunzioniDistintaBase.RecuperaFigli(DBData, RigaFattura.Prodotto, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, 1)
            Dim Componente As FunzioniDistintaBase.DistintaBase
            Dim CampoB As String
            Dim DesProd As FunzioniProdotti.Prodotto
            Dim Quantita As Decimal
            Dim RowDatiDisegno As Siberix.Report.Table.IRow
            Dim CellDati As Siberix.Report.Table.ICell
            Dim testo As Siberix.Report.Text.IText

            If Ingredienti.Count > 0 Then
                RowDatiDisegno = Table.AddRow
                CellDati = RowDatiDisegno.AddCell
                CellDati.Width = New RelativeWidth(50)
                CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Right = 3
                CellDati.Paddings.Left = 8
                CellDati.Alignment.Vertical = Alignment.Middle
                testo = CellDati.AddText
                testo.Alignment.Horizontal = Alignment.Left
                testo.Style = FontPrezzi
                If Language.ContainsKey("compostoda") Then
                    testo.AddContent(Language("compostoda"))
                Else
                    testo.AddContent("compostoda")
                End If

                CellDati = RowDatiDisegno.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(5)

                CellDati = RowDatiDisegno.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowDatiDisegno.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowDatiDisegno.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)
                CellDati = RowDatiDisegno.AddCell
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New RelativeWidth(10)

                CellDati = RowDatiDisegno.AddCell
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New RelativeWidth(5)
            End If

            For Each Componente In Ingredienti
                CampoB = ""
                ' Each component is loaded as a product for its description and unit of measure,
                ' and printed as "code - description".
                DesProd = FunzioniProdotti.PrelevaProdotto(DBData, Componente.Codice, True, True)

                CampoB = DesProd.Descrizione

                RowDatiDisegno = Table.AddRow
                CellDati = RowDatiDisegno.AddCell
                CellDati.Width = New RelativeWidth(50)
                CellDati.Borders.Left = New Border(Graphics.Pens.LightGray)
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Right = 3
                CellDati.Paddings.Left = 8
                CellDati.Alignment.Vertical = Alignment.Middle
                testo = CellDati.AddText
                testo.Alignment.Horizontal = Alignment.Left
                testo.Style = FontPrezzi
                testo.AddContent(Componente.Codice.ToString & " - " & CampoB)

                CellDati = RowDatiDisegno.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(5)
                testo = CellDati.AddText
                testo.Alignment.Horizontal = Alignment.Right
                testo.Style = FontPrezzi
                testo.AddContent(DesProd.UnitaMisura)

                CellDati = RowDatiDisegno.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)
                testo = CellDati.AddText
                testo.Alignment.Horizontal = Alignment.Right
                testo.Style = FontPrezzi
                ' The component quantity is the coefficient times the invoiced quantity, converted
                ' through a string and always shown with two decimals, whatever the configured
                ' quantity decimals. For example, a coefficient of 0.5 on 4 units prints 2.00.
                Quantita = Decimal.Parse(CStr(Componente.Coefficiente * RigaFattura.Quantita))
                testo.AddContent(Quantita.ToString("N2"))

                CellDati = RowDatiDisegno.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)
                CellDati = RowDatiDisegno.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Width = New RelativeWidth(10)
                CellDati = RowDatiDisegno.AddCell
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New RelativeWidth(10)
                CellDati = RowDatiDisegno.AddCell
                CellDati.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New RelativeWidth(5)
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Genera il divider in fondo alla pagina
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_Divider(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim Style As Text.Style = New Text.Style(New Graphics.Font("Arial", 8), Brushes.Black)
            ' Sets the line table's Divider to a fixed 20-unit height with Inner enabled. Its
            ' single cell holds a borderless nested table whose top-bordered row shows the
            ' "continua" notice.
            Dim Divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            Divider.Height = New FixedHeight(20)
            Divider.Inner = True
            Dim cella As Siberix.Report.Table.ICell = Divider.AddCell

            Dim Table As Siberix.Report.Table.ITable = cella.AddTable
            Table.Spacings.All = 0
            Table.Paddings.All = 0

            'Active
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            Cell.Borders.Top = New Border(Graphics.Pens.LightGray)
            Cell.Alignment.Vertical = Alignment.Middle
            Dim ActiveText1 As Siberix.Report.Text.IText = Cell.AddText
            ActiveText1.Style = Style
            ActiveText1.Alignment = Siberix.Report.TextAlignment.Center
            ActiveText1.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The weights/volumes row is added before the totals row, so it prints above the instalments,
    ''' VAT summary and totals on the last page.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ElencoImponibili As Hashtable)
        Try
            Dim StyleSmallB As New Text.Style(New Graphics.Font(Carattere, 8, Graphics.FontStyle.Bold), Brushes.Black)
            Dim Style6B As New Text.Style(New Graphics.Font(Carattere, 8), Brushes.Black)

            PDF_Body_TabellaFooter_DatiVolumiPesi(DBData, Table)

            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, ElencoImponibili)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Genera gli scadenziari e i totali della fattura
    ''' </summary>
    ''' <param name="DBData">Connessione verso il database aziendale</param>
    ''' <param name="Table">Tabella che ospita le righe aggiuntive</param>
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ElencoImponibili As Hashtable)
        ' Builds one fixed-height row with three boxes: instalments (30), VAT summary (40) and
        ' totals (30). The VAT summary and the total tax are computed first, because both the
        ' computed instalments and the totals box need TotaleImposta.
        Try
            Dim StyleSmallB As Text.Style = New Text.Style(New Graphics.Font(Carattere, 9, Graphics.FontStyle.Bold), Brushes.Black)
            Dim Style7B As Text.Style = New Text.Style(New Graphics.Font(Carattere, 8, Graphics.FontStyle.Bold), Brushes.Black)
            Dim Style6B As Text.Style = New Text.Style(New Graphics.Font(Carattere, 8), Brushes.Black)

            Dim Style7 As Text.Style = New Text.Style(New Graphics.Font(Carattere, 5), Brushes.Black)
            Dim RowTotale As Siberix.Report.Table.IRow = Table.AddRow
            ' The 80-unit fixed height keeps the three footer boxes the same size, however many
            ' instalments or VAT lines they hold.
            RowTotale.Height = New FixedHeight(80)

            Dim CellTotale As Siberix.Report.Table.ICell
            Dim TotaleImposta As Decimal = 0
            Dim RigheIva As New ArrayList
            Dim Descrizione As String = ""
            Dim Imponibile As Decimal = 0
            Dim Imposta As Decimal = 0
            Dim ImportoIva As Decimal = 0
            Dim DescIVaImponibileImposta As DescIvaImponibileImposto
            Dim DescrizioneEsenzione As String = ""
            If ElencoImponibili IsNot Nothing Then
                For Each ImponibileIva In ElencoImponibili
                    Descrizione = ""
                    ' If the VAT code has an additional description, it comes first after the
                    ' code, and the standard description follows on a new line.
                    ' Otherwise only the standard description follows the code.
                    DescrizioneEsenzione = CStr(Utility.GetCodeValue(DBData, "an_assogiva", ImponibileIva.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & "")
                    If String.Concat(DescrizioneEsenzione, "").Trim <> "" Then
                        Descrizione = ImponibileIva.key.ToString & " - " & DescrizioneEsenzione & Environment.NewLine & Utility.GetCodeValue(DBData, "an_assogiva", ImponibileIva.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString
                    Else
                        Descrizione = ImponibileIva.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", ImponibileIva.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString
                    End If
                    Imponibile = CDec(ImponibileIva.value)
                    ' The rate is the ALIQUOTA field of the VAT code. The tax on each code is
                    ' rounded away from zero on its own before being summed, so the total tax is a
                    ' sum of rounded amounts.
                    Imposta = CDec(Utility.GetCodeValue(DBData, "an_assogiva", ImponibileIva.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1))
                    ' Example: a taxable amount of 123.45 at rate 22 gives 27.159, which becomes
                    ' 27.16. A midpoint such as 0.25 at rate 10 gives 0.025, which becomes 0.03
                    ' and not 0.02.
                    ImportoIva = Math.Round(Imponibile / 100 * Imposta, 2, MidpointRounding.AwayFromZero)
                    TotaleImposta += ImportoIva
                    DescIVaImponibileImposta = New DescIvaImponibileImposto
                    DescIVaImponibileImposta.Desc = Descrizione
                    DescIVaImponibileImposta.Imponibile = Imponibile
                    DescIVaImponibileImposta.Imposta = ImportoIva
                    RigheIva.Add(DescIVaImponibileImposta)
                Next
            End If
            ' The instalment box holds a nested table: a caption row (due date, amount) and then
            ' one row per instalment.
            CellTotale = RowTotale.AddCell
            CellTotale.Width = New RelativeWidth(30)
            CellTotale.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellTotale.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellTotale.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Alignment.Top

            'Aggiunto table per gestire le scadenze. Valido solo per vendita.
            Dim Table2 As Siberix.Report.Table.ITable = CellTotale.AddTable
            Dim Row As Siberix.Report.Table.IRow = Table2.AddRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim ScadenzeLabel As Siberix.Report.Text.IText

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(50)

            ScadenzeLabel = Cell.AddText
            ScadenzeLabel.Alignment.Horizontal = Alignment.Left
            ScadenzeLabel.Style = Style6B
            If Language.ContainsKey("gumm_scadenze") Then
                ScadenzeLabel.AddContent(Language("gumm_scadenze"))
            Else
                ScadenzeLabel.AddContent("gumm_scadenze")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(50)

            ScadenzeLabel = Cell.AddText
            ScadenzeLabel.Alignment.Horizontal = Alignment.Left
            ScadenzeLabel.Style = Style6B
            If Language.ContainsKey("gumm_importoscadenza") Then
                ScadenzeLabel.AddContent(Language("gumm_importoscadenza"))
            Else
                ScadenzeLabel.AddContent("gumm_importoscadenza")
            End If

            Dim TipoFattura As String
            ' The same TIPOCAUSALE lookup as the heading. The value "N" (credit note) flips the
            ' sign of the amounts shown.
            TipoFattura = CStr(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & "")

            Dim ScadenzeText As String = ""
            Dim LineeScad As Integer = 1
            If TestataFattura.Chiave > 0 Then
                Dim CallmysqlDestinazione As String

                ' Total of the advances already paid on this invoice. With no advance rows SUM
                ' returns DBNull, and the value stays 0.
                CallmysqlDestinazione = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
                Dim Statement As New Odbc.OdbcCommand(CallmysqlDestinazione, DBData)
                Dim Running As Object = Statement.ExecuteScalar()
                Dim ValoreDocAcconto As Decimal = 0
                If Running IsNot DBNull.Value Then
                    ValoreDocAcconto = CDec(Running)
                End If

                ' Instalments come from the first source that has any: first the schedule stored
                ' with the invoice, then the receivables ledger for this invoice key, and finally
                ' a schedule computed from the payment terms.
                Dim ListaScadenzeNew As ArrayList = FunzioniScadenziari.PrelevaScadenzeFattura(DBData, Nothing, CStr(TestataFattura.Chiave), FunzioniScadenziari.TipoScadenziario.Vendite)
                Dim ListaScadenzeDoc As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                Dim ScadenzaDoc As FunzioniFattureVendita.ScadenzaFatturaVendita = Nothing
                Dim ScadenzeNew As FunzioniScadenziari.Scadenza = Nothing
                Dim Scadenza As FunzioniModalitaPagamento.Scadenza = Nothing
                If ListaScadenzeDoc IsNot Nothing AndAlso ListaScadenzeDoc.Count > 0 Then
                    For I = 0 To ListaScadenzeDoc.Count - 1
                        Row = Table2.AddRow

                        ScadenzaDoc = ListaScadenzeDoc(I)
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New RelativeWidth(50)
                        ScadenzeLabel = Cell.AddText
                        ScadenzeLabel.Alignment.Horizontal = Alignment.Left
                        ScadenzeLabel.Style = Style6B
                        ScadenzeLabel.AddContent(Date.ParseExact(CStr(ScadenzaDoc.DataScadenza), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New RelativeWidth(50)
                        ScadenzeLabel = Cell.AddText
                        ScadenzeLabel.Alignment.Horizontal = Alignment.Left
                        ScadenzeLabel.Style = Style6B
                        ' Stored amounts are shown as negative on credit notes and positive
                        ' otherwise, whatever their stored sign. For example, -50 on an invoice
                        ' prints 50.00, and 50 on a credit note prints -50.00.
                        If ScadenzaDoc.Importo < 0 Then
                            If TipoFattura = "N" Then
                                ScadenzeLabel.AddContent(ScadenzaDoc.Importo.ToString("N"))
                            Else
                                ScadenzeLabel.AddContent((-ScadenzaDoc.Importo).ToString("N"))
                            End If
                        Else
                            If TipoFattura = "N" Then
                                ScadenzeLabel.AddContent((-ScadenzaDoc.Importo).ToString("N"))
                            Else
                                ScadenzeLabel.AddContent(ScadenzaDoc.Importo.ToString("N"))
                            End If
                        End If

                    Next
                ElseIf ListaScadenzeNew IsNot Nothing AndAlso ListaScadenzeNew.Count <> 0 Then
                    'Scadenziario a carico del cliente
                    For I = 0 To ListaScadenzeNew.Count - 1
                        Row = Table2.AddRow
                        ScadenzeNew = ListaScadenzeNew(I)
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New RelativeWidth(50)
                        ScadenzeLabel = Cell.AddText
                        ScadenzeLabel.Alignment.Horizontal = Alignment.Left
                        ScadenzeLabel.Style = Style6B
                        ' Both branches print the same date. The amount cell below applies the
                        ' same sign rule as the stored schedule.
                        If ScadenzeNew.Importo < 0 Then
                            ScadenzeLabel.AddContent(Date.ParseExact(CStr(ScadenzeNew.DataScadenza), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        Else
                            ScadenzeLabel.AddContent(Date.ParseExact(CStr(ScadenzeNew.DataScadenza), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        End If

                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New RelativeWidth(50)
                        ScadenzeLabel = Cell.AddText
                        ScadenzeLabel.Alignment.Horizontal = Alignment.Left
                        ScadenzeLabel.Style = Style6B
                        If ScadenzeNew.Importo < 0 Then
                            If TipoFattura = "N" Then
                                ScadenzeLabel.AddContent(ScadenzeNew.Importo.ToString("N"))
                            Else
                                ScadenzeLabel.AddContent((-ScadenzeNew.Importo).ToString("N"))
                            End If
                        Else
                            If TipoFattura = "N" Then
                                ScadenzeLabel.AddContent((-ScadenzeNew.Importo).ToString("N"))
                            Else
                                ScadenzeLabel.AddContent(ScadenzeNew.Importo.ToString("N"))
                            End If
                        End If

                    Next
                Else
                    'Calcolo le scadenze dalla modalita' di pagamento
                    ListaScadenzeNew = FunzioniModalitaPagamento.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - ValoreDocAcconto, TotaleImposta, Intestatario.AttributiFinanziari)
                    If ListaScadenzeNew IsNot Nothing AndAlso ListaScadenzeNew.Count > 0 Then
                        For I = 0 To ListaScadenzeNew.Count - 1
                            Row = Table2.AddRow
                            Scadenza = ListaScadenzeNew(I)
                            Cell = Row.AddCell
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New RelativeWidth(50)
                            ScadenzeLabel = Cell.AddText
                            ScadenzeLabel.Alignment.Horizontal = Alignment.Left
                            ScadenzeLabel.Style = Style6B
                            ScadenzeLabel.AddContent(Date.ParseExact(CStr(Scadenza.DataScadenza), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                            Cell = Row.AddCell
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New RelativeWidth(50)
                            ScadenzeLabel = Cell.AddText
                            ScadenzeLabel.Alignment.Horizontal = Alignment.Left
                            ScadenzeLabel.Style = Style6B
                            ' Each computed instalment shows its installment value plus its VAT
                            ' share, prefixed with "- " on credit notes. For example, a value of
                            ' 500 plus VAT of 110 prints 610.00, or "- 610.00" on a credit note.
                            ScadenzeText = (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N")
                            If TipoFattura = "N" Then
                                ScadenzeText = "- " & ScadenzeText
                            End If
                            ScadenzeLabel.AddContent(ScadenzeText)
                        Next
                    End If
                End If

            End If

            'aggiunge la cella con il riepilogo dell'iva
            CellTotale = RowTotale.AddCell
            ' The VAT box always follows the instalment box, even when the summary list is empty.
            StampaCellaIva(DBData, CellTotale, RigheIva)

            'stampo la cella con imponibile, imposta e totale complessivo
            If TestataFattura.Chiave > 0 Then
                CellTotale = RowTotale.AddCell
                StampaCellaTotale(DBData, CellTotale, TotaleImposta)

            Else
                CellTotale = RowTotale.AddCell
                CellTotale.Width = New RelativeWidth(10)
                CellTotale.Borders.Top = New Border(Graphics.Pens.LightGray)
                CellTotale.Borders.Left = New Border(Graphics.Pens.LightGray)
                CellTotale.Borders.Bottom = New Border(Graphics.Pens.LightGray)
                CellTotale.Paddings.Vertical = 3
                CellTotale.Paddings.Horizontal = 3
                CellTotale.Alignment.Vertical = Alignment.Top
                Dim testo As Siberix.Report.Text.IText = CellTotale.AddText
                testo.Alignment.Horizontal = Alignment.Right
                testo.Style = StyleSmallB
                testo.AddContent(" ")


                CellTotale = RowTotale.AddCell
                CellTotale.Width = New RelativeWidth(15)
                CellTotale.Borders.Top = New Border(Graphics.Pens.LightGray)
                CellTotale.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellTotale.Borders.Bottom = New Border(Graphics.Pens.LightGray)
                CellTotale.Paddings.Vertical = 3
                CellTotale.Paddings.Horizontal = 3
                CellTotale.Alignment.Vertical = Alignment.Top
                testo = CellTotale.AddText
                testo.Alignment.Horizontal = Alignment.Center
                testo.Style = StyleSmallB
                testo.AddContent(" ")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    Private Sub PDF_Body_TabellaFooter_DatiVolumiPesi(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable)
        Try
            Dim StyleSmallB As New Text.Style(New Graphics.Font(Carattere, 9, Graphics.FontStyle.Bold), Brushes.Black)
            Dim Style7B As New Text.Style(New Graphics.Font(Carattere, 8, Graphics.FontStyle.Bold), Brushes.Black)
            Dim Style6B As New Text.Style(New Graphics.Font(Carattere, 8), Brushes.Black)
            Dim Style7 As New Text.Style(New Graphics.Font(Carattere, 5), Brushes.Black)

            Dim RowTotale As Siberix.Report.Table.IRow = Table.AddRow
            ' A single 20-unit row split into three 33-wide columns for net weight, gross weight
            ' and number of packages. The captions use the 5-point style and the values the
            ' 8-point style.
            RowTotale.Height = New FixedHeight(20)

            Dim CellTotale As Siberix.Report.Table.ICell
            CellTotale = RowTotale.AddCell
            CellTotale.Width = New RelativeWidth(100)
            CellTotale.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellTotale.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellTotale.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellTotale.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Alignment.Top

            Dim Table2 As Siberix.Report.Table.ITable = CellTotale.AddTable
            Dim Row As Siberix.Report.Table.IRow = Table2.AddRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim ScadenzeLabel As Siberix.Report.Text.IText

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(33)

            ScadenzeLabel = Cell.AddText
            ScadenzeLabel.Alignment.Horizontal = Alignment.Left
            ScadenzeLabel.Style = Style7
            If Language.ContainsKey("gumm_pesonetto") Then
                ScadenzeLabel.AddContent(Language("gumm_pesonetto"))
            Else
                ScadenzeLabel.AddContent("gumm_pesonetto")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(33)
            Cell.Borders.Left = New Border(Graphics.Pens.LightGray)

            ScadenzeLabel = Cell.AddText
            ScadenzeLabel.Alignment.Horizontal = Alignment.Left
            ScadenzeLabel.Style = Style7
            If Language.ContainsKey("gumm_pesolordo") Then
                ScadenzeLabel.AddContent(Language("gumm_pesolordo"))
            Else
                ScadenzeLabel.AddContent("gumm_pesolordo")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(33)
            Cell.Borders.Left = New Border(Graphics.Pens.LightGray)

            ScadenzeLabel = Cell.AddText
            ScadenzeLabel.Alignment.Horizontal = Alignment.Left
            ScadenzeLabel.Style = Style7
            If Language.ContainsKey("gumm_colli") Then
                ScadenzeLabel.AddContent(Language("gumm_colli"))
            Else
                ScadenzeLabel.AddContent("gumm_colli")
            End If

            Row = Table2.AddRow
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(33)

            ScadenzeLabel = Cell.AddText
            ScadenzeLabel.Alignment.Horizontal = Alignment.Left
            ScadenzeLabel.Style = Style6B
            ' Each value is printed only when above zero, using the quantity decimals. Packages
            ' are formatted the same way, so a count of 3 prints as 3.00 with two quantity
            ' decimals.
            If TestataFattura.PesoNetto > 0 Then
                ScadenzeLabel.AddContent(TestataFattura.PesoNetto.ToString("N" & NumeroDecimaliQuantita))
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(33)
            Cell.Borders.Left = New Border(Graphics.Pens.LightGray)

            ScadenzeLabel = Cell.AddText
            ScadenzeLabel.Alignment.Horizontal = Alignment.Left
            ScadenzeLabel.Style = Style6B
            If TestataFattura.PesoLordo > 0 Then
                ScadenzeLabel.AddContent(TestataFattura.PesoLordo.ToString("N" & NumeroDecimaliQuantita))
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(33)
            Cell.Borders.Left = New Border(Graphics.Pens.LightGray)

            ScadenzeLabel = Cell.AddText
            ScadenzeLabel.Alignment.Horizontal = Alignment.Left
            ScadenzeLabel.Style = Style6B
            If TestataFattura.Colli > 0 Then
                ScadenzeLabel.AddContent(TestataFattura.Colli.ToString("N" & NumeroDecimaliQuantita))
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the 40-wide VAT box with four columns (35/28/9/28): description, taxable amount, a
    ''' spacer, and tax. One row is printed per summary entry, followed by a totals row.
    ''' </summary>
    Private Sub StampaCellaIva(ByRef Dbdata As Odbc.OdbcConnection, ByRef Cell As Siberix.Report.Table.ICell, ByVal ListaIva As ArrayList)
        Try
            Dim StyleSmallB As Text.Style = New Text.Style(New Graphics.Font(Carattere, 9, Graphics.FontStyle.Bold), Brushes.Black)
            Dim Style7B As Text.Style = New Text.Style(New Graphics.Font(Carattere, 8, Graphics.FontStyle.Bold), Brushes.Black)
            Dim Style6B As Text.Style = New Text.Style(New Graphics.Font(Carattere, 8), Brushes.Black)
            Cell.Width = New RelativeWidth(40)
            Cell.Borders.Top = New Border(Graphics.Pens.LightGray)
            Cell.Borders.Left = New Border(Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Dim tableIVA As Siberix.Report.Table.ITable = Cell.AddTable
            Dim IVARow As Siberix.Report.Table.IRow = tableIVA.AddRow
            Dim IVACell As Siberix.Report.Table.ICell = IVARow.AddCell
            IVACell.Paddings.Vertical = 1
            IVACell.Paddings.Horizontal = 1
            IVACell.Width = New RelativeWidth(35)
            Dim IVAText As Siberix.Report.Text.IText = IVACell.AddText
            IVAText.Alignment.Horizontal = Alignment.Center
            IVAText.Style = Style6B
            If Language.ContainsKey("gumm_iva") Then
                IVAText.AddContent(Language("gumm_iva"))
            Else
                IVAText.AddContent("gumm_iva")
            End If

            IVACell = IVARow.AddCell
            IVACell.Paddings.Vertical = 1
            IVACell.Paddings.Horizontal = 1
            IVACell.Width = New RelativeWidth(28)
            IVAText = IVACell.AddText
            IVAText.Alignment.Horizontal = Alignment.Left
            IVAText.Style = Style6B
            If Language.ContainsKey("gumm_imponibile") Then
                IVAText.AddContent(Language("gumm_imponibile"))
            Else
                IVAText.AddContent("gumm_imponibile")
            End If

            IVACell = IVARow.AddCell
            IVACell.Paddings.Vertical = 1
            IVACell.Paddings.Horizontal = 1
            IVACell.Width = New RelativeWidth(9)
            IVAText = IVACell.AddText
            IVAText.Alignment.Horizontal = Alignment.Left
            IVAText.Style = Style6B
            IVAText.AddContent(" ")

            IVACell = IVARow.AddCell
            IVACell.Paddings.Vertical = 1
            IVACell.Paddings.Horizontal = 1
            IVACell.Width = New RelativeWidth(28)
            IVAText = IVACell.AddText
            IVAText.Alignment.Horizontal = Alignment.Center
            IVAText.Style = Style6B
            If Language.ContainsKey("gumm_imposta") Then
                IVAText.AddContent(Language("gumm_imposta"))
            Else
                IVAText.AddContent("gumm_imposta")
            End If
            Dim Contatore As Integer = 0
            Dim ImponibileT As Decimal = 0
            Dim ImpostaT As Decimal = 0
            ' Each entry prints its description (which can span two lines when an additional
            ' description exists), its taxable amount and its tax in "N" format, and adds both
            ' amounts to the running totals shown in the last row.
            For Each Iva As DescIvaImponibileImposto In ListaIva
                Contatore += 1
                IVARow = tableIVA.AddRow
                IVACell = IVARow.AddCell
                IVACell.Paddings.Vertical = 1
                IVACell.Paddings.Horizontal = 1
                IVACell.Width = New RelativeWidth(35)
                IVAText = IVACell.AddText
                IVAText.Alignment.Horizontal = Alignment.Left
                IVAText.Style = Style6B
                IVAText.AddContent(Iva.Desc)

                IVACell = IVARow.AddCell
                IVACell.Paddings.Vertical = 1
                IVACell.Paddings.Horizontal = 1
                IVACell.Width = New RelativeWidth(28)
                IVAText = IVACell.AddText
                IVAText.Alignment.Horizontal = Alignment.Right
                IVAText.Style = Style6B
                IVAText.AddContent(Iva.Imponibile.ToString("N"))
                ImponibileT += Iva.Imponibile

                IVACell = IVARow.AddCell
                IVACell.Paddings.Vertical = 1
                IVACell.Paddings.Horizontal = 1
                IVACell.Width = New RelativeWidth(9)
                IVAText = IVACell.AddText
                IVAText.Alignment.Horizontal = Alignment.Left
                IVAText.Style = Style6B
                IVAText.AddContent(" ")

                IVACell = IVARow.AddCell
                IVACell.Paddings.Vertical = 1
                IVACell.Paddings.Horizontal = 1
                IVACell.Width = New RelativeWidth(28)
                IVAText = IVACell.AddText
                IVAText.Alignment.Horizontal = Alignment.Right
                IVAText.Style = Style6B
                IVAText.AddContent(Iva.Imposta.ToString("N"))
                ImpostaT += Iva.Imposta
            Next

            'Alcune righe senza iva per non far aumentare la grandezza delle celle al variare del numero di righe dettaglio di iva.

            If Contatore < 3 Then
                ' The padding loop runs from Contatore to 3. With 0, 1 or 2 entries it adds 4, 3
                ' or 2 blank rows, so short summaries always show four lines. With three or more
                ' entries nothing is added.
                For I = Contatore To 3
                    IVARow = tableIVA.AddRow
                    IVACell = IVARow.AddCell
                    IVACell.Paddings.Vertical = 1
                    IVACell.Paddings.Horizontal = 1
                    IVACell.Width = New RelativeWidth(100)
                    IVAText = IVACell.AddText
                    IVAText.Alignment.Horizontal = Alignment.Left
                    IVAText.Style = Style6B
                    IVAText.AddContent(" ")
                Next
            End If

            ' The totals row has black top borders over the two amount columns and sums the
            ' taxable and tax amounts of every printed entry, formatted with NumeroDecimaliTotali.
            IVARow = tableIVA.AddRow
            IVACell = IVARow.AddCell
            IVACell.Paddings.Vertical = 1
            IVACell.Paddings.Horizontal = 1
            IVACell.Width = New RelativeWidth(35)
            IVAText = IVACell.AddText
            IVAText.Alignment.Horizontal = Alignment.Center
            IVAText.Style = Style6B
            If Language.ContainsKey("gumm_totale") Then
                IVAText.AddContent(Language("gumm_totale"))
            Else
                IVAText.AddContent("gumm_totale")
            End If

            IVACell = IVARow.AddCell
            IVACell.Paddings.Vertical = 1
            IVACell.Paddings.Horizontal = 1
            IVACell.Width = New RelativeWidth(28)
            IVACell.Borders.Top = New Border(Graphics.Pens.Black)
            IVAText = IVACell.AddText
            IVAText.Alignment.Horizontal = Alignment.Right
            IVAText.Style = Style6B
            IVAText.AddContent(ImponibileT.ToString("N" & NumeroDecimaliTotali))

            IVACell = IVARow.AddCell
            IVACell.Paddings.Vertical = 1
            IVACell.Paddings.Horizontal = 1
            IVACell.Width = New RelativeWidth(9)
            IVAText = IVACell.AddText
            IVAText.Alignment.Horizontal = Alignment.Left
            IVAText.Style = Style6B
            IVAText.AddContent(" ")


            IVACell = IVARow.AddCell
            IVACell.Paddings.Vertical = 1
            IVACell.Paddings.Horizontal = 1
            IVACell.Width = New RelativeWidth(28)
            IVACell.Borders.Top = New Border(Graphics.Pens.Black)
            IVAText = IVACell.AddText
            IVAText.Alignment.Horizontal = Alignment.Right
            IVAText.Style = Style6B
            IVAText.AddContent(ImpostaT.ToString("N" & NumeroDecimaliTotali))
        Catch ex As Exception
            ' Failures here are logged under the fixed name "PWNET" instead of the logged-in user.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the 30-wide totals box with rows in a 40/15/45 split (label, currency, amount):
    ''' taxable total, total tax, optional withholding, the payment-discount row, a blank spacer and
    ''' the grand total.
    ''' </summary>
    Private Sub StampaCellaTotale(ByRef Dbdata As Odbc.OdbcConnection, ByRef Cell As Siberix.Report.Table.ICell, ByVal TotaleImposta As Decimal)
        Try
            Dim StyleSmallB As Text.Style = New Text.Style(New Graphics.Font(Carattere, 9, Graphics.FontStyle.Bold), Brushes.Black)
            Dim Style7B As Text.Style = New Text.Style(New Graphics.Font(Carattere, 8, Graphics.FontStyle.Bold), Brushes.Black)
            Dim Style6B As Text.Style = New Text.Style(New Graphics.Font(Carattere, 8), Brushes.Black)
            Dim Style6 As Text.Style = New Text.Style(New Graphics.Font(Carattere, 9), Brushes.Black)

            Cell.Width = New RelativeWidth(30)
            Cell.Borders.All = New Border(Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Dim tableTot As Siberix.Report.Table.ITable = Cell.AddTable
            Dim TOTRow As Siberix.Report.Table.IRow = tableTot.AddRow
            Dim TotCell As Siberix.Report.Table.ICell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(40)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            Dim TotCellText As Siberix.Report.Text.IText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Left
            TotCellText.Style = Style6
            If Language.ContainsKey("gumm_totaleimponibile") Then
                TotCellText.AddContent(Language("gumm_totaleimponibile"))
            Else
                TotCellText.AddContent("gumm_totaleimponibile")
            End If
            TotCellText.AddContent(": ")

            TotCell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(15)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            TotCellText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Right
            TotCellText.Style = Style6
            TotCellText.AddContent(TestataFattura.Valuta)

            TotCell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(45)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            TotCellText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Right
            TotCellText.Style = Style6
            ' The taxable total is the header's Totale. It is converted to a string and back
            ' before formatting with two decimals, which relies on the current culture for both
            ' steps.
            TotCellText.AddContent(Decimal.Parse(CStr(TestataFattura.Totale)).ToString("N2"))

            TOTRow = tableTot.AddRow
            TotCell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(40)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            TotCellText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Left
            TotCellText.Style = Style6
            If Language.ContainsKey("gumm_totaleimposta") Then
                TotCellText.AddContent(Language("gumm_totaleimposta"))
            Else
                TotCellText.AddContent("gumm_totaleimposta")
            End If
            TotCellText.AddContent(": ")

            TotCell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(15)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            TotCellText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Right
            TotCellText.Style = Style6
            TotCellText.AddContent(TestataFattura.Valuta)

            TotCell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(45)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            TotCellText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Right
            TotCellText.Style = Style6
            TotCellText.AddContent(Decimal.Parse(CStr(TotaleImposta)).ToString("N2"))

            'stampo la riga con le eventuali ritenute e lo sconto pagamento
            If TestataFattura.TotRitenuta <> 0 Then
                TOTRow = tableTot.AddRow
                TotCell = TOTRow.AddCell
                TotCell.Width = New RelativeWidth(40)
                TotCell.Paddings.Vertical = 1
                TotCell.Paddings.Horizontal = 1
                TotCell.Alignment.Vertical = Alignment.Top
                TotCellText = TotCell.AddText
                TotCellText.Alignment.Horizontal = Alignment.Left
                TotCellText.Style = Style6
                If Language.ContainsKey("gumm_totaleritenute") Then
                    TotCellText.AddContent(Language("gumm_totaleritenute"))
                Else
                    TotCellText.AddContent("gumm_totaleritenute")
                End If
                TotCellText.AddContent(": ")

                TotCell = TOTRow.AddCell
                TotCell.Width = New RelativeWidth(15)
                TotCell.Paddings.Vertical = 1
                TotCell.Paddings.Horizontal = 1
                TotCell.Alignment.Vertical = Alignment.Top
                TotCellText = TotCell.AddText
                TotCellText.Alignment.Horizontal = Alignment.Right
                TotCellText.Style = Style6
                TotCellText.AddContent(TestataFattura.Valuta)

                TotCell = TOTRow.AddCell
                TotCell.Width = New RelativeWidth(45)
                TotCell.Paddings.Vertical = 1
                TotCell.Paddings.Horizontal = 1
                TotCell.Alignment.Vertical = Alignment.Top
                TotCellText = TotCell.AddText
                TotCellText.Alignment.Horizontal = Alignment.Right
                TotCellText.Style = Style6
                TotCellText.AddContent(TestataFattura.TotRitenuta.ToString("N2"))
            End If

            ' The payment-discount row is always added, so the box keeps its layout. Its label,
            ' currency and negated amount are filled in only when vaScontoPag is not zero.
            TOTRow = tableTot.AddRow
            TotCell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(40)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            TotCellText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Left
            TotCellText.Style = Style6
            If TestataFattura.vaScontoPag <> 0 Then
                If Language.ContainsKey("gumm_scontopagamento") Then
                    TotCellText.AddContent(Language("gumm_scontopagamento"))
                Else
                    TotCellText.AddContent("gumm_scontopagamento")
                End If
                TotCellText.AddContent(": ")
            End If

            TotCell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(15)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            TotCellText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Right
            TotCellText.Style = Style6
            If TestataFattura.vaScontoPag <> 0 Then TotCellText.AddContent(TestataFattura.Valuta)

            TotCell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(45)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            TotCellText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Right
            TotCellText.Style = Style6
            If TestataFattura.vaScontoPag <> 0 Then TotCellText.AddContent("-" & Decimal.Parse(CStr(TestataFattura.vaScontoPag)).ToString("N2"))

            TOTRow = tableTot.AddRow
            TotCell = TOTRow.AddCell
            TotCellText = TotCell.AddText
            TotCellText.Style = Style6
            TotCellText.AddContent(" ")

            TOTRow = tableTot.AddRow
            TotCell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(40)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            TotCellText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Left
            TotCellText.Style = StyleSmallB
            If Language.ContainsKey("gumm_totale") Then
                TotCellText.AddContent(Language("gumm_totale"))
            Else
                TotCellText.AddContent("gumm_totale")
            End If
            TotCellText.AddContent(": ")

            TotCell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(15)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            TotCellText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Right
            TotCellText.Style = StyleSmallB
            TotCellText.AddContent(TestataFattura.Valuta)

            TotCell = TOTRow.AddCell
            TotCell.Width = New RelativeWidth(45)
            TotCell.Paddings.Vertical = 1
            TotCell.Paddings.Horizontal = 1
            TotCell.Alignment.Vertical = Alignment.Top
            TotCellText = TotCell.AddText
            TotCellText.Alignment.Horizontal = Alignment.Right
            TotCellText.Style = StyleSmallB
            ' Grand total = taxable total + total tax − payment discount − withholding. For
            ' example, 1000 + 220 − 10 − 0 prints 1,210.00 with the culture's separators.
            TotCellText.AddContent(Decimal.Parse(CStr(TestataFattura.Totale + TotaleImposta - TestataFattura.vaScontoPag - TestataFattura.TotRitenuta)).ToString("N2"))
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
#End Region

#End Region

#End Region

#End Region

End Class
