' Builds the PDF of one sales invoice, credit note or pre-invoice with Siberix.Report, reading the
' header, lines, notes, down payments, VAT codes and payment instalments from the company database
' over ODBC. GeneraStampa opens the connection, loads the English label dictionary into Language,
' reads the invoice header and hands the same connection to PDF, which adds the page header, the
' page footer and a body container. PDF_Body fills one table in a fixed order: a heading block
' that repeats on each page, the seven-column article grid, then the totals strip. While the line
' builder draws the lines it fills a Hashtable of taxable sums per VAT code, and the totals
' builder reads that table to compute VAT, instalments and the grand total. Each builder catches
' and logs its own exceptions, so a failing part leaves that section incomplete while the rest is
' still published, and the caller receives the file path as returned by Utility.CryptData, or an
' empty string when the outer steps fail.
Imports System.Data.Odbc
Imports Siberix.Report
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports PWKernel.ExtendedClasses
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Graphics
Imports Graphics = Siberix.Graphics
Imports Text = Siberix.Report.Text
Imports System.IO
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniDDTVendita
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniModalitaPagamento

''' <summary>
''' Keeps the login context, the helper objects and the label dictionary that every builder method
''' reads. The helpers are created once in the constructor and reused on each GeneraStampa call,
''' while Language is reloaded on every call.
''' </summary>
Public Class BrataLor_FatturaVendita

    ''' <summary>
    ''' Login context passed to every helper; it supplies the company connection string and the user
    ''' name recorded with each logged exception.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Shared helper used for folder paths, code-table lookups, date checks, exception logging and
    ''' encrypting the returned path; it is built from the same login in the constructor.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label dictionary assigned only inside GeneraStampa, before PDF is called, so the builders
    ''' depend on being reached through that method. Each lookup checks ContainsKey first and falls
    ''' back to fixed text, so a missing key changes the wording but never raises an error.
    ''' </summary>
    Private Language As Dictionary(Of String, String)

    ''' <summary>
    ''' Location passed to Utility.GetDictionary when the labels are loaded; it is kept from the
    ''' constructor so every print reads its labels from the same place.
    ''' </summary>
    Private IndirizzoDictionary As String

    ''' <summary>
    ''' Invoice helper reused for the header, the lines, the header notes and the stored
    ''' instalments; it shares this instance's login.
    ''' </summary>
    Private FunzioniFattureVendita As FunzioniFattureVendita
    ''' <summary>
    ''' Registry helper used for holders, single addresses and VAT exemption declarations.
    ''' </summary>
    Private FunzioniElementi As FunzioniElementi

#Region " ************** COSTRUTTORE ************* "

    ''' <summary>
    ''' Stores the login and the dictionary location and creates the helpers once. Nothing touches
    ''' the database here; the connection is opened separately for each print.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue

        FunzioniFattureVendita = New FunzioniFattureVendita(Login)
        FunzioniElementi = New FunzioniElementi(Login)
    End Sub

#End Region 'Costruttore

#Region " ************** FUNZIONI PUBLIC ********** "

#Region " Stampe fatture "

    ''' <summary>
    ''' Returns the encrypted full path of the published PDF, or an empty string when opening the
    ''' connection, reading the header or publishing throws. The steps run in a fixed order: open
    ''' the connection, load labels, read the header, build every section on the open connection,
    ''' publish, close. Builders catch their own errors, so a partly built document can still be
    ''' published and its path returned.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        Dim DBData As New OdbcConnection
        Try
            ' Sets the default return value; both exits below return explicitly as well.
            GeneraStampa = ""

            'APERTURA CONNESSIONE DATABASE AZIENDALE
            DBData.ConnectionString = Login.DBAziendaString
            ' The same open connection is passed into every builder, so it must stay open until
            ' the whole report has been built; no builder closes it.
            DBData.Open()

            ' Labels are always loaded for the "en" language in the "application" group, whatever
            ' the customer, so every caption and title comes out in that language or in the fixed
            ' fallbacks.
            Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")

            ' The header record drives everything else: its key selects the lines, notes, down
            ' payments and instalments, and its number and date name the output file.
            Dim Fattura As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            ' The name joins the invoice number and the raw date value, so number 15 with an
            ' eight-digit yyyyMMdd date gives FTV_15_ followed by those eight digits and .pdf.
            ' Printing the same invoice again builds the same name in the same folder.
            Dim NomeFile As String = "FTV_" & Fattura.NumeroFattura & "_" & Fattura.DataFattura & ".pdf"
            ' The file name is appended to the folder string without any separator, so the path
            ' from CreatePath for the documents area is expected to end with one.
            Dim PathFile As String = Utility.CreatePath(TypePath.Documenti, "GENERIC") & NomeFile
            Dim Report As New Siberix.Report.Report

            ' Builds all sections into the in-memory report. Errors inside are logged there and do
            ' not reach this Try, so Publish still runs after a section has failed.
            PDF(DBData, Report, Fattura)

            ' Writes the PDF file; an exception here skips the close and the return below and goes
            ' to the Catch, which returns an empty string.
            Report.Publish(PathFile, FileFormat.PDF)

            ' Closed explicitly before the path is encrypted; the State check in Finally avoids a
            ' second close and still closes the connection when an earlier step threw.
            DBData.Close()

            ' Callers get the path in the form produced by Utility.CryptData, not as plain text.
            Return (Utility.CryptData(PathFile))

        Catch ex As Exception
            ' The exception is logged with the user name and swallowed; callers can detect the
            ' failure only through the empty return value.
            Utility.LogRecord(ex, Login.Utente)
            Return ("")
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates a single A4 portrait section and fills it in order: the page header, the page footer
    ''' with page numbers, then a container named ContainerDati that holds the body. Header and
    ''' footer belong to the section and are set to repeat, so they appear on every page the body
    ''' runs onto.
    ''' </summary>
    Private Sub PDF(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As TestataFatturaVendita)
        Try
            'SECTION
            Dim Section As ISection = Report.AddSection()
            ' Every layout width used below, such as the 575-unit footer rule, assumes this A4
            ' portrait page.
            Section.PageSize = PageSizes.A4
            Section.PageOrientation = PageOrientation.Portrait

            'HEADER
            PDF_Header(Section)

            'FOOTER
            PDF_Footer(Section)

            'CONTAINER
            Dim Container As IContainer = Section.AddContainer("ContainerDati")

            ' Only the body reads the database; the header and footer use fixed text, the logo
            ' file and the page counters.
            PDF_Body(DBData, Container, TestataFattura)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the company block in a 60-unit page header that repeats on every page: an optional
    ''' logo on the left, a bold company name, a label column and a details column, all placed at
    ''' absolute coordinates inside the header.
    ''' </summary>
    Private Sub PDF_Header(ByRef Section As ISection)
        Try
            ' Two styles only: 9-point bold for the company name and 7-point regular for both text
            ' columns.
            Dim TestoStyle_Grosso_Bold As New Text.Style(New Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim TestoStyle As New Text.Style(New Graphics.Font("Arial", 7), Brushes.Black)

            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader
            Header.Repeat = True
            Header.Height = 60

            ' The logo is read from the GENERIC print folder. When the file is absent the image is
            ' skipped and the text blocks keep their fixed positions, so the left part of the
            ' header stays empty.
            Dim PathLogo As String = Utility.CreatePath(TypePath.Stampe, "GENERIC", , , 0) & "LogoAzienda.png"
            If File.Exists(PathLogo) Then
                Dim Logo As New Graphics.Image(PathLogo)
                ' The image is anchored at offset (20, 10) from the top-left corner of the header.
                Dim Image As IImage = Header.AddImage(Logo, 20, 10)
                ' The fixed 96 by 62 box sets the logo's printed size whatever the image's own
                ' pixel dimensions are.
                Image.Width = New FixedWidth(96)
                Image.Height = New FixedHeight(62)
            End If

            ' Positions are absolute offsets inside the header: the company name at (245, 12), the
            ' label column at (245, 25) and the details column at (325, 25), so label and details
            ' start on the same line side by side.
            Dim Text As IText = Header.AddText(245, 12)
            Text.Style = TestoStyle_Grosso_Bold
            Text.Alignment() = TextAlignment.Left
            Text.AddContent("CONTOSO TRADING LTD")

            Text = Header.AddText(245, 25)
            Text.Style = TestoStyle
            Text.Alignment() = TextAlignment.Left
            ' The label text is followed by two line breaks, which pad its block below the single
            ' visible line.
            Dim ValoreTesto = ""
            ValoreTesto &= "Administrative office:"
            ValoreTesto &= System.Environment.NewLine
            ValoreTesto &= System.Environment.NewLine

            Text.AddContent(ValoreTesto)

            Text = Header.AddText(325, 25)
            Text.Style = TestoStyle
            Text.Alignment() = TextAlignment.Left
            ' Four lines are joined with NewLine; any extra line makes the block taller inside the
            ' fixed 60-unit header.
            Dim ValoreTesto2 = ""
            ValoreTesto2 &= "Example Business Park -  PO Box 00000, Sample City"
            ValoreTesto2 &= System.Environment.NewLine & "Tel: +000 (00) 0000000   -  Fax: +000 (00) 0000001"
            ValoreTesto2 &= System.Environment.NewLine & "e-mail:  sales@contoso.example"
            ValoreTesto2 &= System.Environment.NewLine & "Paid Up Share Capital of AED 1,000,000.00"

            Text.AddContent(ValoreTesto2)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a 20-unit repeating footer that holds only a light gray rule 575 units wide, then
    ''' attaches the page numbering to the section.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As ISection)
        Try
            Dim TestoStyle As New Text.Style(New Graphics.Font("Arial", 8), Brushes.Black)

            Dim Footer As IFooter = Section.AddFooter
            Footer.Repeat = True
            Footer.Height = 20

            ' The table placed at offset (10, 0) receives no rows or text; only its width and top
            ' border are set, which forms the separator above the page number.
            Dim Table As Table.ITable = Footer.AddTable(10, 0)
            Table.Width = New FixedWidth(575)

            Table.Borders.Top = New Border(Pens.LightGray)

            Dim PageNumbering As New PageNumbering
            ' {0} is replaced with the current page and {1} with the page count, giving text such
            ' as page 2 of 5 in the footer.
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = TestoStyle
            ' Offset 9 places the number below the rule drawn at the top of the 20-unit footer.
            PageNumbering.OffsetY = 9
            ' Continue and SkipFirst are both off, so numbering is not carried over from an
            ' earlier section and the first page also shows its number.
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False

            Section.PageNumbering = PageNumbering
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one full-width table whose single cell holds TableDati, then fills TableDati through
    ''' three calls in a fixed order: the repeating heading block, the article grid, the totals
    ''' strip. ListaImponibili is created here, filled by the line builder and read by the totals
    ''' builder, so the order of the last two calls cannot be swapped.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, ByVal Container As IContainer, ByVal TestataFattura As TestataFatturaVendita)
        Try
            Dim TablePrincipale As ITable = Container.AddTable
            TablePrincipale.Width = New RelativeWidth(100)
            ' Spacing of 20 on the top and both sides and 5 at the bottom separates the body from
            ' the page header and footer areas.
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' Maps each VAT code to the sum of its rounded line amounts; it starts empty on every
            ' print.
            Dim ListaImponibili As New Hashtable

            Dim TableRow As IRow = TablePrincipale.AddRow
            Dim TableCell As ICell = TableRow.AddCell

            ' TableDati sits inside the outer cell with zero spacing, so its rows use the full
            ' inner width.
            Dim TableDati As ITable = TableCell.AddTable()
            TableDati.Spacings.All = 0

            ' The holder is loaded by its original code with preferred legal addresses. It
            ' supplies the VAT number, the tax code, the fallback shipping address and, in the
            ' totals, the financial attributes for computed instalments. Unlike the other holder
            ' lookups, this overload is called without the open connection.
            Dim Intestatario As AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, ModalitaRecuperoindirizzi.LegalePreferenziale, False, True, False)
            ' A blank or missing code means the holder was not found. The exception ends the whole
            ' body here and the Catch below logs it, so the published PDF then carries only the
            ' page header and footer.
            If (Intestatario.Codice Is Nothing OrElse Intestatario.Codice.Trim = "") Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If
            ' All three builders receive TableDati and the same Intestatario; the last two also
            ' share the same Hashtable instance.
            PDF_Body_Intestazione(DBData, TableDati, TestataFattura, Intestatario)

            ' Must run before the footer call, because it is the only place that adds to
            ' ListaImponibili.
            PDF_Body_RigheDoc(DBData, TableDati, TestataFattura, ListaImponibili, Intestatario)

            ' Reads the sums left in ListaImponibili by the previous call to build the VAT lines,
            ' instalments and total.
            PDF_Body_Footer(DBData, TableDati, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#Region " **** INTESTAZIONE ***** "

    ''' <summary>
    ''' Fills the header of TableDati, which repeats on each page, with a title row and two address
    ''' boxes, then a grid of three caption-and-value bands: number, date, customer code, reason,
    ''' VAT number and tax code, then payment, delivery and shipping methods with net and gross
    ''' weight. A reason of type N switches the title and the number and date captions to
    ''' credit-note wording.
    ''' </summary>
    Private Sub PDF_Body_Intestazione(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Table.ITable, ByVal TestataFattura As TestataFatturaVendita, ByVal Intestatario As AnagraficaElementi)
        Try
            ' Styles run from 11-point bold for the title, through 8-point bold for the number and
            ' date values and 8-point regular for other values, down to 5-point for the small
            ' captions above each value.
            Dim TestoStyle_Titolo As New Text.Style(New Graphics.Font("Arial", 11, FontStyle.Bold), Brushes.Black)
            Dim TestoStyle_Intestazione As New Text.Style(New Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim TestoStyle_Sottotitolo As New Text.Style(New Graphics.Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim TestoStyle_Contenuto As New Text.Style(New Graphics.Font("Arial", 8), Brushes.Black)
            Dim TestoStyle_Nota As New Text.Style(New Graphics.Font("Arial", 5), Brushes.Black)

            ' Using the table's own Header makes this whole block repeat at the top of every page
            ' the invoice spans, above the article grid.
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            Header.Repeat = True

            Dim TableHeader As ICell = Header.AddCell

            ' The billing holder comes from ClienteFatturazione, which can differ from the
            ' original holder used for the VAT number and tax code. A blank code raises an
            ' exception, so the Catch logs it and this whole heading block stops at that point.
            Dim IntestatarioFatturazione As AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, ModalitaRecuperoindirizzi.LegalePreferenziale, False, True, False)
            If (IntestatarioFatturazione.Codice Is Nothing OrElse IntestatarioFatturazione.Codice.Trim = "") Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            'DESTINATARIO DOCUMENTO
            Dim IntestatarioSpedizione As New AnagraficaElementi
            'Se rifclisped contiene un solo codice elemento lo prendo come intestatario della spedizione e la metto in sostituzione del cliente di provenienza
            If TestataFattura.RifClieSped.Split(",").Count = 1 Then
                ' A string with no comma splits into exactly one element, empty string included,
                ' so an empty RifClieSped is looked up too and the blank-code check then swaps in
                ' the billing holder. For example "C001" loads that code, while "C001,C002" skips
                ' this block.
                IntestatarioSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, ModalitaRecuperoindirizzi.LegalePreferenziale, False, True, False)
                If (IntestatarioSpedizione.Codice Is Nothing OrElse IntestatarioSpedizione.Codice.Trim = "") Then
                    IntestatarioSpedizione = IntestatarioFatturazione
                End If
            End If

            ' The reason type decides the wording: "N" selects the credit-note title and captions,
            ' and any other value, including an empty result, gives invoice or pre-invoice
            ' wording. Appending "" turns a Nothing result into an empty string before the
            ' comparisons.
            Dim TipoNota As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True) & ""

            'TITOLO
            Dim TableTitolo As ITable = TableHeader.AddTable
            ' The title row splits 40/60: the document title on the left and the two address boxes
            ' on the right, vertically centred.
            TableTitolo.Spacings.Top = 10
            Dim TableRowTitolo As IRow = TableTitolo.AddRow

            Dim TableCellTitolo1 As ICell = TableRowTitolo.AddCell
            TableCellTitolo1.Width = New RelativeWidth(40)
            TableCellTitolo1.Alignment.Vertical = Alignment.Middle
            Dim Testo As IText = TableCellTitolo1.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Titolo
            Testo.Paddings.Vertical = 3
            ' The credit-note title wins over the pre-invoice flag: a reason of type N prints the
            ' credit-note title even when PreFattura is set.
            If TipoNota = "N" Then ' nota accredito
                If Language.ContainsKey("htpdoc_notaaccredito") Then
                    Testo.AddContent(Language("htpdoc_notaaccredito"))
                Else
                    Testo.AddContent("CREDIT NOTE")
                End If
            Else ' nota debito o fattura
                ' For documents that are not credit notes, the PreFattura flag picks between the
                ' pre-invoice and the invoice title.
                If TestataFattura.PreFattura Then
                    If Language.ContainsKey("htpdoc_prefatturavendita") Then
                        Testo.AddContent(Language("htpdoc_prefatturavendita"))
                    Else
                        Testo.AddContent("PRE-INVOICE")
                    End If
                Else
                    If Language.ContainsKey("htpdoc_fatturavendita") Then
                        Testo.AddContent(Language("htpdoc_fatturavendita"))
                    Else
                        Testo.AddContent("INVOICE")
                    End If
                End If
            End If

            Dim TableCellTitolo2 As ICell = TableRowTitolo.AddCell
            TableCellTitolo2.Width = New RelativeWidth(60)
            ' A nested two-by-two table: captions in the first row and name plus address text in
            ' the second, each half 50 percent wide.
            Dim TableIntestatario As ITable = TableCellTitolo2.AddTable
            Dim TableRowIntestatario As IRow = TableIntestatario.AddRow
            Dim TableCellIntestaraio As ICell = TableRowIntestatario.AddCell
            TableCellIntestaraio.Paddings.Vertical = 2
            TableCellIntestaraio.Paddings.Horizontal = 3
            ' Only the leftmost cell draws a left border and every cell draws its right one, so
            ' neighbouring cells share a single line instead of a doubled one; every grid in this
            ' class follows the same pattern.
            TableCellIntestaraio.Borders.Left = New Border(Pens.Black)
            TableCellIntestaraio.Borders.Right = New Border(Pens.Black)
            TableCellIntestaraio.Borders.Top = New Border(Pens.Black)
            TableCellIntestaraio.Width = New RelativeWidth(50)
            Testo = TableCellIntestaraio.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If Language.ContainsKey("htpdoc_indirizzofatturazione") Then
                Testo.AddContent(Language("htpdoc_indirizzofatturazione"))
            Else
                Testo.AddContent("indirizzo fatturazione")
            End If

            TableCellIntestaraio = TableRowIntestatario.AddCell
            TableCellIntestaraio.Paddings.Vertical = 2
            TableCellIntestaraio.Paddings.Horizontal = 3
            TableCellIntestaraio.Width = New RelativeWidth(50)
            TableCellIntestaraio.Borders.Right = New Border(Pens.Black)
            TableCellIntestaraio.Borders.Top = New Border(Pens.Black)
            ' The shipping caption cell has no left border, because the billing cell beside it
            ' already draws the shared line.
            Testo = TableCellIntestaraio.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If Language.ContainsKey("htpdoc_indirizzospedizione") Then
                Testo.AddContent(Language("htpdoc_indirizzospedizione"))
            Else
                Testo.AddContent("indirizzo spedizione")
            End If

            'riga con indirizzo
            TableRowIntestatario = TableIntestatario.AddRow
            TableCellIntestaraio = TableRowIntestatario.AddCell
            TableCellIntestaraio.Paddings.Vertical = 2
            TableCellIntestaraio.Paddings.Horizontal = 3
            TableCellIntestaraio.Width = New RelativeWidth(50)
            TableCellIntestaraio.Borders.Left = New Border(Pens.Black)
            TableCellIntestaraio.Borders.Right = New Border(Pens.Black)
            Testo = TableCellIntestaraio.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            ' Address text uses the 8-point style, larger than the 5-point captions above it.
            Testo.Style = TestoStyle_Contenuto
            'indirizzo fatturazione
            If TestataFattura.IndirizzoClieFatt <> 0 Then
                ' This address is loaded over the open connection, unlike the shipping address
                ' lookup below.
                Dim IndirizzoFatturazione As AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)
                Dim ValoreTesto = IntestatarioFatturazione.RagioneSociale
                ValoreTesto &= System.Environment.NewLine & IndirizzoFatturazione.Via & ", " & IndirizzoFatturazione.Civico
                ValoreTesto &= System.Environment.NewLine & IndirizzoFatturazione.CAP & " " & IndirizzoFatturazione.Localita & " " & IndirizzoFatturazione.Provincia
                ValoreTesto &= System.Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoFatturazione.Nazione, "CODICE", "DESCRIZIONE") & ""

                Testo.AddContent(ValoreTesto)
            Else
                Dim ValoreTesto = IntestatarioFatturazione.RagioneSociale
                Testo.AddContent(ValoreTesto)
            End If

            TableCellIntestaraio = TableRowIntestatario.AddCell
            TableCellIntestaraio.Paddings.Vertical = 2
            TableCellIntestaraio.Paddings.Horizontal = 3
            TableCellIntestaraio.Width = New RelativeWidth(50)
            TableCellIntestaraio.Borders.Right = New Border(Pens.Black)
            Testo = TableCellIntestaraio.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Contenuto
            'indirizzo spedizione
            If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                Dim IndirizzoSpedizione As AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                Dim ValoreTesto = IntestatarioSpedizione.RagioneSociale
                ValoreTesto &= System.Environment.NewLine & IndirizzoSpedizione.Via & ", " & IndirizzoSpedizione.Civico
                ValoreTesto &= System.Environment.NewLine & IndirizzoSpedizione.CAP & " " & IndirizzoSpedizione.Localita & " " & IndirizzoSpedizione.Provincia
                ValoreTesto &= System.Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoSpedizione.Nazione, "CODICE", "DESCRIZIONE") & ""
                Testo.AddContent(ValoreTesto)
            Else
                ' Fallback: the first address of the original holder as loaded with preferred
                ' legal addresses. When the holder has no addresses, only its name is printed,
                ' followed by three line breaks.
                If Intestatario.Indirizzi.Count > 0 Then
                    Dim IndirizzoSpedizione As AnagraficaIndirizzo = CType(Intestatario.Indirizzi(0), AnagraficaIndirizzo)
                    Dim ValoreTesto = Intestatario.RagioneSociale
                    ValoreTesto &= System.Environment.NewLine & IndirizzoSpedizione.Via & ", " & IndirizzoSpedizione.Civico
                    ValoreTesto &= System.Environment.NewLine & IndirizzoSpedizione.CAP & " " & IndirizzoSpedizione.Localita & " " & IndirizzoSpedizione.Provincia
                    ValoreTesto &= System.Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoSpedizione.Nazione, "CODICE", "DESCRIZIONE") & ""
                    Testo.AddContent(ValoreTesto)
                Else
                    Dim ValoreTesto = Intestatario.RagioneSociale & System.Environment.NewLine
                    ValoreTesto &= System.Environment.NewLine
                    ValoreTesto &= System.Environment.NewLine
                    Testo.AddContent(ValoreTesto)
                End If
            End If

            ' Second table under the title row: three bands, each a caption row above a value row.
            ' The first band's widths 15, 15, 15, 25, 15, 15 and the second band's 23, 22, 25, 15,
            ' 15 each add up to 100.
            Dim TableDati As ITable = TableHeader.AddTable()

            Dim TableRow As IRow = TableDati.AddRow

            'TITOLO NUMERO
            Dim TableCell As ICell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Left = New Border(Pens.Black)
            TableCell.Borders.Right = New Border(Pens.Black)
            ' Caption cells carry a top border and the value cells below them carry none, so each
            ' caption and its value read as one box; the last value row adds bottom borders to
            ' close the grid.
            TableCell.Borders.Top = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            ' Same type N switch as the title, so a credit note shows note-number and note-date
            ' captions instead of invoice ones.
            If TipoNota = "N" Then
                If Language.ContainsKey("htpdoc_numeronota") Then
                    Testo.AddContent(Language("htpdoc_numeronota"))
                Else
                    Testo.AddContent("NUMERO NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_numerofattura") Then
                    Testo.AddContent(Language("htpdoc_numerofattura"))
                Else
                    Testo.AddContent("NUMERO FATTURA")
                End If
            End If

            'TITOLO DATA
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Top = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If TipoNota = "N" Then
                If Language.ContainsKey("htpdoc_datanota") Then
                    Testo.AddContent(Language("htpdoc_datanota"))
                Else
                    Testo.AddContent("DATA NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_datafattura") Then
                    Testo.AddContent(Language("htpdoc_datafattura"))
                Else
                    Testo.AddContent("DATA FATTURA")
                End If
            End If

            'TITOLO CLIENTE
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Top = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If Language.ContainsKey("htpdoc_cliente") Then
                Testo.AddContent(Language("htpdoc_cliente"))
            Else
                Testo.AddContent("CLIENTE")
            End If

            'TITOLO CAUSALE
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(25)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Top = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If Language.ContainsKey("htpdoc_causale") Then
                Testo.AddContent(Language("htpdoc_causale"))
            Else
                Testo.AddContent("CAUSALE")
            End If

            'TITOLO PARTITA IVA
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Top = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If Language.ContainsKey("htpdoc_partitaiva") Then
                Testo.AddContent(Language("htpdoc_partitaiva"))
            Else
                Testo.AddContent("P.IVA")
            End If

            'TITOLO CODICE FISCALE
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Top = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If Language.ContainsKey("htpdoc_codicefiscale") Then
                Testo.AddContent(Language("htpdoc_codicefiscale"))
            Else
                Testo.AddContent("COD.FIS.")
            End If

            'RIGA DATI

            TableRow = TableDati.AddRow

            'VALORE NUMERO
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Left = New Border(Pens.Black)
            TableCell.Borders.Right = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Sottotitolo
            ' The number is printed as stored, in the 8-point bold style, with no formatting.
            Testo.AddContent(TestataFattura.NumeroFattura)

            'VALORE DATA
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Right = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Sottotitolo
            ' The date is held as yyyyMMdd; after the IsDate check it is parsed with that exact
            ' pattern and shown as dd/MM/yyyy. An empty or invalid value prints a single space
            ' instead.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                Testo.AddContent(Date.ParseExact(CType(TestataFattura.DataFattura, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
            Else
                Testo.AddContent(" ")
            End If

            'VALORE CLIENTE
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Right = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Contenuto
            ' The customer cell shows the original holder's code, not its name; the names already
            ' appear in the address boxes.
            Testo.AddContent(TestataFattura.IntestatarioOriginale)

            'VALORE CAUSALE
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(25)
            TableCell.Borders.Right = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Contenuto
            ' A blank reason code leaves the cell with no text; otherwise the description is read
            ' from an_causaliven by CODICE.
            If Trim(TestataFattura.Causale) <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True) & "")
            End If

            'VALORE PARTITA IVA
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Right = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Contenuto
            ' Both "" and "0" count as missing, so a VAT number stored as 0 prints as a space
            ' rather than 0. Both this and the tax code come from the original holder, not from
            ' the billing holder.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                Testo.AddContent(Intestatario.PartitaIVA)
            Else
                Testo.AddContent(" ")
            End If

            'VALORE CODICE FISCALE
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Right = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Contenuto
            ' The same "" and "0" rule applies to the tax code.
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                Testo.AddContent(Intestatario.CodiceFiscale)
            Else
                Testo.AddContent(" ")
            End If

            ' Second caption band, with widths 23, 22, 25, 15 and 15.
            TableRow = TableDati.AddRow

            'TITOLO PAGAMENTO
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(23)
            TableCell.Borders.Left = New Border(Pens.Black)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Top = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If Language.ContainsKey("htpdoc_modalitapagamento") Then
                Testo.AddContent(Language("htpdoc_modalitapagamento"))
            Else
                Testo.AddContent("MODALITA' DI PAGAMENTO")
            End If


            'TITOLO CONSEGNA
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(22)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Top = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If Language.ContainsKey("htpdoc_modalitaconsegna") Then
                Testo.AddContent(Language("htpdoc_modalitaconsegna"))
            Else
                Testo.AddContent("MODALITA CONSEGNA")
            End If

            'TITOLO SPEDIZIONE
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(25)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Top = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If Language.ContainsKey("htpdoc_modalitaspedizione") Then
                Testo.AddContent(Language("htpdoc_modalitaspedizione"))
            Else
                Testo.AddContent("MODALITA SPEDIZIONE")
            End If

            'TITOLO PESO NETTO
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Top = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If Language.ContainsKey("htpdoc_pesonetto") Then
                Testo.AddContent(Language("htpdoc_pesonetto"))
            Else
                Testo.AddContent("PESO NETTO")
            End If

            'TITOLO PESO LORDO
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Top = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Nota
            If Language.ContainsKey("htpdoc_pesolordo") Then
                Testo.AddContent(Language("htpdoc_pesolordo"))
            Else
                Testo.AddContent("PESO LORDO")
            End If

            ' Last value row of the grid; every cell in it carries a bottom border that closes the
            ' heading block.
            TableRow = TableDati.AddRow

            'VALORE PAGAMENTO
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(23)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Left = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Contenuto
            ' Payment, delivery and shipping cells each print the description from their own code
            ' table, an_modpag, an_modcons and an_modsped, looked up by CODICE, or a single space
            ' when the header code is blank.
            If Trim(TestataFattura.ModalitaPagamento) <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "")
            Else
                Testo.AddContent(" ")
            End If


            'VALORE CONSEGNA
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(22)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            TableCell.Borders.Right = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Contenuto
            If Trim(TestataFattura.ModalitaConsegna) <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True) & "")
            Else
                Testo.AddContent(" ")
            End If

            'VALORE SPEDIZIONE
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(25)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            TableCell.Borders.Right = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Contenuto
            If Trim(TestataFattura.ModalitaSpedizione) <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True) & "")
            Else
                Testo.AddContent(" ")
            End If

            'VALORE PESO NETTO
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            TableCell.Borders.Right = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Contenuto
            ' Weights print in en-US N2 format followed by KG, so 1234.5 becomes "1,234.50 KG"; a
            ' zero or negative value prints a space.
            If TestataFattura.PesoNetto > 0 Then
                Testo.AddContent(TestataFattura.PesoNetto.ToString("N2", Globalization.CultureInfo.CreateSpecificCulture("en-US")) & " KG")
            Else
                Testo.AddContent(" ")
            End If

            'VALORE PESO LORDO
            TableCell = TableRow.AddCell
            TableCell.Paddings.Vertical = 2
            TableCell.Paddings.Horizontal = 3
            TableCell.Width = New RelativeWidth(15)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            TableCell.Borders.Right = New Border(Pens.Black)
            Testo = TableCell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Contenuto
            ' The gross weight shown is PesoLordo plus PesoPallet, so 100 plus 25 gives "125.00
            ' KG". The sum prints only when PesoLordo itself is positive, so a pallet weight alone
            ' never appears.
            If TestataFattura.PesoLordo > 0 Then
                Testo.AddContent((TestataFattura.PesoLordo + TestataFattura.PesoPallet).ToString("N2", Globalization.CultureInfo.CreateSpecificCulture("en-US")) & " KG")
            Else
                Testo.AddContent(" ")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region 'Intestazione

#Region " ***** RIGHE DOCUMENTO ****** "

    ''' <summary>
    ''' Adds one row to TableDati that holds TableRighe, the seven-column article grid, and fills it
    ''' in order: captions as a repeating table header, the data rows, the page-break divider, then
    ''' a closing bordered row. Every row added to TableRighe by the helpers below uses the widths
    ''' 50, 5, 10, 10, 10, 10, 5, summing to 100, so that the vertical borders line up from row to
    ''' row.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Table.ITable, ByVal TestataFattura As TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As AnagraficaElementi)
        Try
            Dim TableRowDati As IRow = TablePrincipale.AddRow()
            Dim TableCellDati As ICell = TableRowDati.AddCell()

            Dim TableRighe As ITable = TableCellDati.AddTable()
            TableRighe.Spacings.Vertical = 3
            ' The top border on the grid runs above the gray caption row.
            TableRighe.Borders.Top = New Border(Pens.Black)

            PDF_Body_RigheDoc_Header(TableRighe)

            ' This call both draws the lines and fills ListaImponibili, which the totals strip
            ' reads later.
            PDF_Body_RigheDoc_Dati(DBData, TableRighe, TestataFattura, ListaImponibili, Intestatario)

            ' Sets the content shown where the article grid breaks across pages; see
            ' PDF_Body_Divider.
            PDF_Body_Divider(TableRighe, TestataFattura)

            ' Closing row: seven empty cells with right and bottom borders close the grid under
            ' the last data row, using the same widths as every other row.
            Dim TableRiga As IRow = TableRighe.AddRow
            Dim TableCell As ICell = TableRiga.AddCell
            TableCell.Width = New RelativeWidth(50)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Left = New Border(Pens.Black)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            ' The first cell holds a group with a stretcher of clearance 55, which sets how much
            ' vertical space this last row takes below the data.
            Dim PaginaGroup As IGroup = TableCell.AddGroup

            Dim PaginaStretcher As IStretcher = PaginaGroup.AddStretcher
            PaginaStretcher.Clearance = 55

            TableCell = TableRiga.AddCell
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            TableCell.Width = New RelativeWidth(5)
            TableCell = TableRiga.AddCell
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            TableCell.Width = New RelativeWidth(10)
            TableCell = TableRiga.AddCell
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            TableCell.Width = New RelativeWidth(10)
            TableCell = TableRiga.AddCell
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            TableCell.Width = New RelativeWidth(10)
            TableCell = TableRiga.AddCell
            TableCell.Width = New RelativeWidth(10)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            TableCell.Borders.Right = New Border(Pens.Black)
            TableCell = TableRiga.AddCell
            TableCell.Width = New RelativeWidth(5)
            TableCell.Borders.Bottom = New Border(Pens.Black)
            TableCell.Borders.Right = New Border(Pens.Black)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the caption row of the article grid inside the table's own Header, so the captions
    ''' repeat at the top of each page the lines continue on. Seven gray cells follow the same width
    ''' sequence as the data rows, and only the first has a left border.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Table.ITable)
        Try
            Dim TestoStyle_Sottotitolo As New Text.Style(New Graphics.Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            ' A light gray fill of (218, 218, 218) marks the caption row.
            Dim BrushGrigio As SolidColorBrush = New SolidColorBrush(New Graphics.Color(218, 218, 218))

            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            Header.Repeat = True
            Dim Cell As ICell = Header.AddCell

            Dim TableTitoli As ITable = Cell.AddTable
            ' Zero spacing lets the caption table fill the header cell exactly, so its borders
            ' meet those of the data rows below.
            TableTitoli.Spacings.All = 0
            Dim RowHeader As IRow = TableTitoli.AddRow

            Dim CellaIntestazione As ICell = RowHeader.AddCell
            CellaIntestazione.Background.Brush = BrushGrigio
            CellaIntestazione.Width = New RelativeWidth(50)
            CellaIntestazione.Borders.Right = New Border(Pens.Black)
            CellaIntestazione.Borders.Left = New Border(Pens.Black)
            CellaIntestazione.Borders.Bottom = New Border(Pens.Black)
            CellaIntestazione.Paddings.Vertical = 3
            CellaIntestazione.Paddings.Horizontal = 3
            ' Captions are aligned to the bottom of their cells, so captions of different lengths
            ' share a baseline.
            CellaIntestazione.Alignment.Vertical = Alignment.Bottom
            Dim Testo As IText = CellaIntestazione.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Sottotitolo
            If Language.ContainsKey("htpdoc_articolo") Then
                Testo.AddContent(Language("htpdoc_articolo"))
            Else
                Testo.AddContent("articolo")
            End If

            CellaIntestazione = RowHeader.AddCell
            CellaIntestazione.Background.Brush = BrushGrigio
            CellaIntestazione.Borders.Right = New Border(Pens.Black)
            CellaIntestazione.Borders.Bottom = New Border(Pens.Black)
            CellaIntestazione.Width = New RelativeWidth(5)
            CellaIntestazione.Paddings.Vertical = 3
            CellaIntestazione.Paddings.Horizontal = 3
            CellaIntestazione.Alignment.Vertical = Alignment.Bottom
            Testo = CellaIntestazione.AddText()
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = TestoStyle_Sottotitolo
            ' The unit-of-measure caption is fixed text and, unlike the other captions, is not
            ' looked up in Language.
            Testo.AddContent("um")

            CellaIntestazione = RowHeader.AddCell
            CellaIntestazione.Background.Brush = BrushGrigio
            CellaIntestazione.Borders.Right = New Border(Pens.Black)
            CellaIntestazione.Borders.Bottom = New Border(Pens.Black)
            CellaIntestazione.Width = New RelativeWidth(10)
            CellaIntestazione.Paddings.Vertical = 3
            CellaIntestazione.Paddings.Horizontal = 3
            CellaIntestazione.Alignment.Vertical = Alignment.Bottom
            Testo = CellaIntestazione.AddText()
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = TestoStyle_Sottotitolo
            If Language.ContainsKey("htpdoc_quantita") Then
                Testo.AddContent(Language("htpdoc_quantita"))
            Else
                Testo.AddContent("quantità")
            End If

            CellaIntestazione = RowHeader.AddCell
            CellaIntestazione.Background.Brush = BrushGrigio
            CellaIntestazione.Borders.Right = New Border(Pens.Black)
            CellaIntestazione.Borders.Bottom = New Border(Pens.Black)
            CellaIntestazione.Width = New RelativeWidth(10)
            CellaIntestazione.Paddings.Vertical = 3
            CellaIntestazione.Paddings.Horizontal = 3
            CellaIntestazione.Alignment.Vertical = Alignment.Bottom
            Testo = CellaIntestazione.AddText()
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = TestoStyle_Sottotitolo
            If Language.ContainsKey("htpdoc_prezzo") Then
                Testo.AddContent(Language("htpdoc_prezzo"))
            Else
                Testo.AddContent("prezzo")
            End If

            CellaIntestazione = RowHeader.AddCell
            CellaIntestazione.Background.Brush = BrushGrigio
            CellaIntestazione.Borders.Right = New Border(Pens.Black)
            CellaIntestazione.Borders.Bottom = New Border(Pens.Black)
            CellaIntestazione.Width = New RelativeWidth(10)
            CellaIntestazione.Paddings.Vertical = 3
            CellaIntestazione.Paddings.Horizontal = 3
            CellaIntestazione.Alignment.Vertical = Alignment.Bottom
            Testo = CellaIntestazione.AddText()
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = TestoStyle_Sottotitolo
            If Language.ContainsKey("htpdoc_sconti") Then
                Testo.AddContent(Language("htpdoc_sconti"))
            Else
                Testo.AddContent("sconti")
            End If

            CellaIntestazione = RowHeader.AddCell
            CellaIntestazione.Background.Brush = BrushGrigio
            CellaIntestazione.Borders.Bottom = New Border(Pens.Black)
            CellaIntestazione.Borders.Right = New Border(Pens.Black)
            CellaIntestazione.Width = New RelativeWidth(10)
            CellaIntestazione.Paddings.Vertical = 3
            CellaIntestazione.Paddings.Horizontal = 3
            CellaIntestazione.Alignment.Vertical = Alignment.Bottom
            Testo = CellaIntestazione.AddText()
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = TestoStyle_Sottotitolo
            If Language.ContainsKey("htpdoc_importonetto") Then
                Testo.AddContent(Language("htpdoc_importonetto"))
            Else
                Testo.AddContent("importo netto")
            End If

            CellaIntestazione = RowHeader.AddCell
            CellaIntestazione.Background.Brush = BrushGrigio
            CellaIntestazione.Borders.Bottom = New Border(Pens.Black)
            CellaIntestazione.Borders.Right = New Border(Pens.Black)
            CellaIntestazione.Width = New RelativeWidth(5)
            CellaIntestazione.Paddings.Vertical = 3
            CellaIntestazione.Paddings.Horizontal = 3
            CellaIntestazione.Alignment.Vertical = Alignment.Bottom
            Testo = CellaIntestazione.AddText()
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = TestoStyle_Sottotitolo
            If Language.ContainsKey("htpdoc_iva") Then
                Testo.AddContent(Language("htpdoc_iva"))
            Else
                Testo.AddContent("iva")
            End If

            Header.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints one bold italic row that names a delivery note: label, note number and date as
    ''' dd/MM/yyyy, followed by six empty cells that keep the seven-column layout. The note header
    ''' is read again on every call, so the caller calls this only when the delivery-note key
    ''' changes.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal ChiaveDDT As Integer)
        Try
            'PROVO A PRELEVARE IL DDT PER VEDERE SE C'E'

            Dim FunzioniDDTVendita As New FunzioniDDTVendita(Login)
            Dim TestataDDT As TestataDDTVendita = Nothing
            TestataDDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
            ' A key of 0 or less means the note was not found. The exception skips the row, the
            ' Catch logs it, and the caller goes on with the invoice line.
            If TestataDDT.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita")
            End If

            ' An italic font with Bold then switched on gives bold italic; the same style is used
            ' for the blank cells.
            Dim TestoStyle_Sottotitolo_Dx As New Text.Style(New Graphics.Font("Arial", 8, FontStyle.Italic), Brushes.Black)
            TestoStyle_Sottotitolo_Dx.Font.Bold = True

            Dim Row As IRow = Table.AddRow
            Dim Cell As ICell = Row.AddCell
            Cell.Width = New RelativeWidth(50)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Paddings.Top = 8 'Metto il padding top perchè il fondo per questa stampa dell"intestazione è alto
            Cell.Paddings.Bottom = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Dim Testo As IText = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Dim Valore As String = ""
            If Language.ContainsKey("htpdoc_riferimentiddt") Then
                Valore = Language("htpdoc_riferimentiddt")
            Else
                Valore = "Nostra DDT"
            End If
            ' The text takes the form label, ": ", a space, the number, a space, "date", a space
            ' and the date, so number 123 reads "<label>:  123 date " followed by the date in
            ' dd/MM/yyyy. The date is parsed without the IsDate check, so a value not in yyyyMMdd
            ' throws into the Catch.
            Valore &= ": "
            Valore &= " " & TestataDDT.NumeroDDT & " "
            Valore &= "date"
            Valore &= " " & Date.ParseExact(CType(TestataDDT.DataDDT, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            Testo.AddContent(Valore)

            ' The remaining six cells stay empty apart from a space or empty text; they exist only
            ' so the row carries the same widths and right borders as the line rows.
            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent(" ")

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent("")

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent("")

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent("")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent("")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(5)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a row with an invoice line's references text and, when valid, its reference date, in
    ''' the same bold italic style and seven-column layout as the delivery-note row.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Riferimenti(ByRef Table As Table.ITable, ByVal RigaFattura As RigaFattura)
        Try
            Dim TestoStyle_Sottotitolo_Dx As New Text.Style(New Graphics.Font("Arial", 8, FontStyle.Italic), Brushes.Black)
            TestoStyle_Sottotitolo_Dx.Font.Bold = True

            Dim Row As IRow = Table.AddRow

            Dim Cell As ICell = Row.AddCell
            Cell.Width = New RelativeWidth(50)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Paddings.Top = 8 'Metto il padding top perchè il fondo per questa stampa dell"intestazione è alto
            Cell.Paddings.Bottom = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Dim Testo As IText = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Dim Valore As String = ""
            If Language.ContainsKey("htpdoc_riferimenti") Then
                Valore = Language("htpdoc_riferimenti")
            Else
                Valore = "Riferimenti"
            End If
            Valore &= ": "
            ' With blank references the row still prints, holding only the label and ": ". The
            ' date is added only when references exist and the date passes IsDate, so references
            ' "ORD 7" give "<label>: ORD 7  date " and then dd/MM/yyyy, with two spaces before
            ' "date".
            If Trim(RigaFattura.Riferimenti) <> "" Then
                Valore &= RigaFattura.Riferimenti
                Valore &= " "
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                    Valore &= " date " & Date.ParseExact(CType(RigaFattura.DataRiferimenti, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                End If
            End If
            Testo.AddContent(Valore)
            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent(" ")

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent("")

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent("")

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent("")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent("")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(5)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = TestoStyle_Sottotitolo_Dx
            Testo.AddContent("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Emits the article grid rows in order: header notes marked TESTATA, then for each invoice
    ''' line any delivery-note heading, any reference heading, the line itself and its detail notes,
    ''' then notes marked FONDO, and last one row per down payment. Meanwhile it adds each line's
    ''' rounded amount to ElencoImponibili under its VAT code for the totals strip.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As AnagraficaElementi)
        Try
            ' The product helper is created once per call and reused for every spare-part lookup
            ' in the loop.
            Dim FunzioniProdotti As New FunzioniProdotti(Login)


            Dim Testo As IText

            ' One 8-point style is shared by header notes, line text, bottom notes and
            ' down-payment rows.
            Dim Style As New Text.Style(New Graphics.Font("Arial", 8), Brushes.Black)

            ' Header notes are fetched once and scanned twice, once for TESTATA and once for
            ' FONDO, so a note with any other position is not printed in the grid.
            Dim RigaNoteTestata = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, ModalitaRestituzioneNota.Lista, NoteDaRecuperare.CommentiAltezzaRiga)

            'STAMPO EVENTUALI COMMENTI IN TESTA A TUTTI I  DOCUMENTI
            For Each Nota As FunzioniCommenti.Nota In RigaNoteTestata
                ' A note prints only when its POSIZIONE field is exactly TESTATA after trimming,
                ' compared case-sensitively, and its FATTURA field reads true in any letter case;
                ' appending "" covers a missing value.
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    Dim Riga As IRow = Table.AddRow
                    Dim Cell As ICell = Riga.AddCell
                    Cell.Width = New RelativeWidth(50)
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Borders.Left = New Border(Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Alignment.Bottom
                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Alignment.Left
                    Testo.Style = Style
                    Testo.AddContent(Nota.Nota)

                    ' Six empty bordered cells complete the seven columns, so the vertical lines
                    ' continue through the note row.
                    Cell = Riga.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(5)
                    Cell = Riga.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(10)
                    Cell = Riga.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(10)
                    Cell = Riga.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(10)
                    Cell = Riga.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(10)
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell = Riga.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(5)
                    Cell.Borders.Right = New Border(Pens.Black)
                End If
            Next

            ' These three values hold the previous line's delivery-note key and references, so a
            ' heading is emitted only when the value changes between consecutive lines. Lines of
            ' one note that are not contiguous get the heading again: keys 5, 5, 7, 5 print
            ' headings before the first, third and fourth lines.
            Dim ValoreDDTPrecedente As String = ""
            Dim ValoreRiferimentoPrecedente As String = ""
            Dim ValoreDataRiferimentoPrecedente As Integer = 0
            ' Lines are used in the order RecuperaRigheFatturaVendita returns them; the grouping
            ' above depends on that order.
            Dim RighePerFrazionamento = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave)

            For Each RigaFattura As RigaFattura In RighePerFrazionamento

                ' The comparison is on the key's text, so the first line always differs from the
                ' empty start value.
                If ValoreDDTPrecedente <> RigaFattura.ChiaveDDT.ToString Then
                    ValoreDDTPrecedente = RigaFattura.ChiaveDDT.ToString
                    ' A key of 0 or less is remembered without printing a heading, so lines that
                    ' do not come from a delivery note print none.
                    If Integer.Parse(ValoreDDTPrecedente) > 0 Then
                        PDF_Body_RigheDoc_Dati_RiferimentiDDT(DBData, Table, ValoreDDTPrecedente)
                    End If
                End If


                ' A reference heading appears when either the text or the date changes. Both start
                ' as "" and 0, so a first line with no references and date 0 prints none; the
                ' remembered values are updated on every line.
                If RigaFattura.Riferimenti <> ValoreRiferimentoPrecedente OrElse RigaFattura.DataRiferimenti <> ValoreDataRiferimentoPrecedente Then
                    PDF_Body_RigheDoc_Dati_Riferimenti(Table, RigaFattura)
                End If
                ValoreRiferimentoPrecedente = RigaFattura.Riferimenti
                ValoreDataRiferimentoPrecedente = RigaFattura.DataRiferimenti

                ' Main line row; cells use top padding 5 and bottom alignment, so text sits at the
                ' foot of each cell.
                Dim NumeroRiga As IRow = Table.AddRow

                Dim NumeroCella As ICell = NumeroRiga.AddCell
                NumeroCella.Width = New RelativeWidth(50)
                NumeroCella.Borders.Left = New Border(Pens.Black)
                NumeroCella.Borders.Right = New Border(Pens.Black)
                NumeroCella.Paddings.Top = 5
                NumeroCella.Paddings.Horizontal = 3
                NumeroCella.Alignment.Vertical = Alignment.Bottom
                Testo = NumeroCella.AddText()
                Testo.Alignment.Horizontal = Alignment.Left
                Testo.Style = Style
                ' The description depends on the line type: spare parts read the product record,
                ' comment, revenue and sales-expense lines print their own description, and
                ' intervention lines print code and description. Any other type leaves the
                ' description cell empty.
                Select Case RigaFattura.TipoRiga
                    Case TipoRigaCicloAttivo.Ricambio
                        ' A failed product lookup throws, which ends the whole line loop through
                        ' the Catch below, so later lines, bottom notes and down payments are not
                        ' printed and the VAT sums keep only the lines drawn so far.
                        Dim Prodotto As Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, True)
                        If (Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = "") Then
                            Throw New Exception("er_PrelevaProdotto")
                        End If

                        'Recupero la descrizione da mettere in stampa
                        Dim DescrizioneDaStampare As String = Prodotto.Descrizione
                        'Recupero la descrizione in lingua INGLESE e, se presente prendo questa ...
                        For Each DescrizioneInLingua As DescrizioneProdotto In Prodotto.DescrizioniInLingua
                            ' The first English description with non-blank text and type Standard
                            ' or Fattura wins, in list order; otherwise the product's main
                            ' description is kept.
                            If DescrizioneInLingua.Lingua = "EN" AndAlso Trim(DescrizioneInLingua.Valore) <> "" AndAlso (DescrizioneInLingua.TipoDescrizione = TipoDesc.Standard OrElse DescrizioneInLingua.TipoDescrizione = TipoDesc.Fattura) Then
                                DescrizioneDaStampare = DescrizioneInLingua.Valore
                                Exit For
                            End If
                        Next

                        ' Printed as the line's product code, " - ", then the chosen description.
                        Testo.AddContent(RigaFattura.Prodotto & " - " & DescrizioneDaStampare)
                    Case TipoRigaCicloAttivo.Commento, TipoRigaCicloAttivo.Ricavo, TipoRigaCicloAttivo.Spesa_Vendita
                        Testo.AddContent(RigaFattura.DescrizioneProdotto)
                    Case TipoRigaCicloAttivo.Intervento
                        Testo.AddContent(RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto)
                End Select

                '** UNITA DI MISURA
                '   --> prodotto
                '   --> commento
                '   --> intervento
                Dim Cella As ICell = NumeroRiga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(5)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom
                ' Unit and quantity print only for spare-part and sales-expense lines; the other
                ' types get the bordered cell with no text.
                If RigaFattura.TipoRiga = TipoRigaCicloAttivo.Ricambio OrElse RigaFattura.TipoRiga = TipoRigaCicloAttivo.Spesa_Vendita Then
                    Testo = Cella.AddText()
                    Testo.Alignment.Horizontal = Alignment.Center
                    Testo.Style = Style
                    Testo.AddContent(RigaFattura.UnitaMisura)
                End If


                '** QUANTITA'
                '   --> prodotto
                '   --> commento
                '   --> intervento
                Cella = NumeroRiga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom
                If RigaFattura.TipoRiga = TipoRigaCicloAttivo.Ricambio OrElse RigaFattura.TipoRiga = TipoRigaCicloAttivo.Spesa_Vendita Then
                    Testo = Cella.AddText()
                    Testo.Alignment.Horizontal = Alignment.Right
                    Testo.Style = Style
                    ' Quantity uses en-US N0, so 1234 prints as "1,234" and fractions are rounded
                    ' to whole numbers in the display only.
                    Testo.AddContent(RigaFattura.Quantita.ToString("N0", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                End If


                '** PREZZO
                '   --> prodotto
                '   --> commento
                '   --> intervento
                Cella = NumeroRiga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom
                Testo = Cella.AddText()
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = Style
                ' Every type except revenue prints the price with five decimals, so 12.5 becomes
                ' "12.50000"; this includes comment and intervention lines.
                If RigaFattura.TipoRiga <> TipoRigaCicloAttivo.Ricavo Then
                    Testo.AddContent(RigaFattura.Prezzo.ToString("N5", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                End If


                '** SCONTO
                '   --> prodotto
                '   --> commento
                '   --> intervento
                Cella = NumeroRiga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom
                Testo = Cella.AddText()
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = Style

                ' Up to three discounts are joined with commas, each with its percent sign. Zero
                ' discounts are skipped, so 10 and 5 give "10.00%,5.00%". A zero first discount
                ' with a second of 5 gives "5.00%".
                If RigaFattura.TipoRiga <> TipoRigaCicloAttivo.Ricavo Then
                    Dim Sconto As String = ""
                    If RigaFattura.Sconto1 <> 0 Then
                        Sconto &= RigaFattura.Sconto1.ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")) & "%"
                    End If
                    If RigaFattura.Sconto2 <> 0 Then
                        Sconto &= If(Sconto = "", "", ",") & RigaFattura.Sconto2.ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")) & "%"
                    End If
                    If RigaFattura.Sconto3 <> 0 Then
                        Sconto &= If(Sconto = "", "", ",") & RigaFattura.Sconto3.ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")) & "%"
                    End If
                    Testo.AddContent(Sconto)
                End If


                '** TOTALE
                '   --> prodotto
                '   --> commento
                '   --> intervento
                Cella = NumeroRiga.AddCell
                Cella.Width = New RelativeWidth(10)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom
                Testo = Cella.AddText()
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = Style

                If RigaFattura.TipoRiga <> TipoRigaCicloAttivo.Ricavo Then
                    ' The amount is rounded to two decimals before formatting, and the same
                    ' rounded value is what enters the VAT sums, so printed lines and taxable
                    ' totals agree; 10.004 shows as "10.00".
                    Testo.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                End If


                '** IVA
                '   --> prodotto
                '   --> commento
                '   --> intervento
                Cella = NumeroRiga.AddCell
                Cella.Width = New RelativeWidth(5)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom
                Testo = Cella.AddText()
                Testo.Alignment.Horizontal = Alignment.Center
                Testo.Style = Style
                ' The VAT code cell is empty for revenue lines, although their amount is still
                ' added to the VAT group below.
                If RigaFattura.TipoRiga <> TipoRigaCicloAttivo.Ricavo Then
                    Testo.AddContent(RigaFattura.CodiceIva)
                End If
                ' The sum runs for every line type, keyed by CodiceIva as given, empty codes
                ' included; two lines of 10.00 and 5.13 with the same code leave 15.13 under that
                ' code. Sums under an empty code are later skipped by the totals builder.
                If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) Then
                    Dim ValoreGiaPresente As Decimal = ElencoImponibili.Item(RigaFattura.CodiceIva)
                    ValoreGiaPresente += Math.Round(RigaFattura.VaTot, 2)
                    ElencoImponibili.Item(RigaFattura.CodiceIva) = ValoreGiaPresente
                Else
                    Dim ValoreImponibilePerGruppo As Decimal = 0
                    ValoreImponibilePerGruppo = Math.Round(RigaFattura.VaTot, 2)
                    ElencoImponibili.Add(RigaFattura.CodiceIva, ValoreImponibilePerGruppo)
                End If

                ' Detail notes print right under the line they belong to.
                PDF_Body_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)
            Next

            'Recupero le note in fondo
            Dim MetterePieDiPagina As Boolean = True
            For Each Nota As FunzioniCommenti.Nota In RigaNoteTestata
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    Dim Riga As IRow = Table.AddRow
                    ' KeepSolid keeps each bottom-note row from being split across a page break.
                    Riga.KeepSolid = True
                    Dim Cell As ICell = Riga.AddCell
                    Cell.Width = New RelativeWidth(50)
                    Cell.Borders.Left = New Border(Pens.Black)
                    Cell.Borders.Right = New Border(Pens.Black)
                    If MetterePieDiPagina Then
                        Cell.Paddings.Top = 50
                        Cell.Paddings.Bottom = 3
                        MetterePieDiPagina = False
                    Else
                        Cell.Paddings.Vertical = 3
                    End If
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Alignment.Bottom
                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Alignment.Left
                    Testo.Style = Style
                    Testo.AddContent(Nota.Nota)

                    Cell = Riga.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(5)
                    Cell = Riga.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(10)
                    Cell = Riga.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(10)
                    Cell = Riga.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(10)
                    Cell = Riga.AddCell
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(10)
                    Cell = Riga.AddCell
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(5)
                End If
            Next

            'PER OGNI ACCONTO STAMPO UNA RIGA DI INFORMAZIONE
            'Se ci sono degli acconti ne stampo l'importo
            Dim SqlAcconto As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"

            Dim cmdAcconto As New OdbcCommand(SqlAcconto, DBData)
            cmdAcconto.Parameters.AddWithValue("CHIAVEFATTURA", TestataFattura.Chiave)
            Dim adpAcconto As New OdbcDataAdapter(cmdAcconto)
            Dim dtAcconto As New DataTable
            adpAcconto.Fill(dtAcconto)
            Dim rowAcconto As DataRow
            ' One row per stored down payment, showing its DATA converted from yyyyMMdd to
            ' dd/MM/yyyy and its VALORE; these rows are informational and do not change the VAT
            ' sums.
            For Each rowAcconto In dtAcconto.Rows
                Dim Riga As IRow = Table.AddRow
                Dim Cella As ICell = Riga.AddCell
                Cella.Width = New RelativeWidth(50)
                Cella.Borders.Left = New Border(Pens.Black)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Left
                Testo.Style = Style
                ' VALORE is parsed with Decimal.Parse in the current culture and then formatted in
                ' en-US N, so 250 prints as "250.00".
                Testo.AddContent("Già pagato con acconto in data" & " " & Date.ParseExact(rowAcconto("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(rowAcconto("VALORE")).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(5)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)
                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New RelativeWidth(10)
                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New RelativeWidth(5)
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one indented 7-point italic row under an invoice line for each of its notes flagged
    ''' RIPORTASUFATTURA true, except notes of the discount type.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RigaDettagliata(ByRef Table As Table.ITable, ByVal RigaFattura As RigaFattura)
        Try
            'STAMPO EVENTUALI NOTE CON IL FLAG DETTAGLIATA
            Dim TestoDett As IText
            Dim StyleDett As New Text.Style(New Graphics.Font("Arial", 7, FontStyle.Italic), Brushes.Black)
            For Each Nota As FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' Prefixing "0" makes a missing or empty type read as 0 in the comparison with
                ' TipoNota.Sconto, while a value such as 3 becomes "03", which Visual Basic
                ' converts to the number 3 when comparing with the enum.
                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & Nota.CampiCodice("TIPONOTA")).Trim <> TipoNota.Sconto Then
                    Dim Riga As IRow = Table.AddRow
                    Dim Cella As ICell = Riga.AddCell
                    Cella.Width = New RelativeWidth(50)
                    Cella.Borders.Left = New Border(Pens.Black)
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Paddings.Right = 3
                    ' Left padding 8, against 3 for the line text, indents the note beneath its
                    ' line.
                    Cella.Paddings.Left = 8
                    Cella.Alignment.Vertical = Alignment.Bottom
                    TestoDett = Cella.AddText
                    TestoDett.Alignment.Horizontal = Alignment.Left
                    TestoDett.Style = StyleDett
                    ' AddRichContent lets markup stored in the note text shape its formatting,
                    ' unlike the plain AddContent used for header notes.
                    TestoDett.AddRichContent(Nota.Nota)

                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(5)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(5)
                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a customs-tariff row under a spare-part line when the holder's Nazione differs from 82.
    ''' The product reference's tariff is used when the reference has a positive key and a non-blank
    ''' tariff, otherwise the product's own tariff, and nothing prints when both are blank.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_TariffaDogonale(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal RigaFattura As RigaFattura, ByVal Intestatario As AnagraficaElementi, ByVal Prodotto As Prodotto, ByVal Referenza As ReferenzaProdotto)
        Try
            'Se il cliente è italiano non stampo nulla
            '** TARIFFA DOGANALE
            '   --> prodotto
            If Intestatario.Nazione <> 82 AndAlso RigaFattura.TipoRiga = TipoRigaCicloAttivo.Ricambio Then
                Dim StyleDett As New Text.Style(New Graphics.Font("Arial", 8), Brushes.Black)
                Dim TestoDett As IText

                If Referenza.Chiave > 0 AndAlso Trim(Referenza.TariffaDoganale) <> "" Then
                    Dim Riga As IRow = Table.AddRow
                    Dim Cella As ICell = Riga.AddCell
                    Cella.Width = New RelativeWidth(50)
                    Cella.Borders.Left = New Border(Pens.Black)
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Paddings.Right = 3
                    ' Left padding 10 indents the tariff text a little further than detail notes.
                    Cella.Paddings.Left = 10
                    Cella.Alignment.Vertical = Alignment.Bottom
                    TestoDett = Cella.AddText
                    TestoDett.Alignment.Horizontal = Alignment.Left
                    TestoDett.Style = StyleDett
                    TestoDett.AddContent("customs tariff: " & Referenza.TariffaDoganale)

                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(5)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(5)
                ElseIf Trim(Prodotto.TariffaDoganale) <> "" Then
                    Dim Riga As IRow = Table.AddRow
                    Dim Cella As ICell = Riga.AddCell
                    Cella.Width = New RelativeWidth(50)
                    Cella.Borders.Left = New Border(Pens.Black)
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Paddings.Right = 3
                    Cella.Paddings.Left = 10
                    Cella.Alignment.Vertical = Alignment.Bottom
                    TestoDett = Cella.AddText
                    TestoDett.Alignment.Horizontal = Alignment.Left
                    TestoDett.Style = StyleDett
                    TestoDett.AddContent("customs tariff " & Prodotto.TariffaDoganale)

                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(5)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(5)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region 'Righe documento

    ''' <summary>
    ''' Sets the table divider, the content placed where the article grid breaks onto a new page: a
    ''' single centred 8-point line with a top border carrying a continuation notice.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Table.ITable, ByVal TestataFattura As TestataFatturaVendita)
        Try
            Dim TestoStyle As New Text.Style(New Graphics.Font("Arial", 8), Brushes.Black)

            Dim Divider As IDivider = TablePrincipale.Divider
            Divider.Inner = True

            Dim CellsDivider As ICell = Divider.AddCell()

            Dim TableDivider As ITable = CellsDivider.AddTable()
            ' Zero spacing and padding keep the divider row as thin as its one line of text.
            TableDivider.Spacings.All = 0
            TableDivider.Paddings.All = 0
            Dim RowDivider As IRow = TableDivider.AddRow()

            Dim CellDivider As ICell = RowDivider.AddCell()
            ' The top border closes the grid's columns at the bottom of the page before the
            ' notice.
            CellDivider.Borders.Top = New Border(Pens.Black)
            CellDivider.Alignment.Vertical = Alignment.Bottom
            Dim Testo As IText = CellDivider.AddText()
            Testo.Style = TestoStyle
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            Testo.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            'LE DIVISIONI SONO CONTROLLATE DA UN BREAKPOINT SUL CAMPO LACHIAVE
            'PER ILFONDO METTO -1 COSI VA SEMPRE ALL'ULTIMA PAGINA
            Dim NuovoDDT As New TestataFatturaVendita
            NuovoDDT.Chiave = -1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for the totals strip; it passes the same table, header, VAT sums and holder
    ''' straight on to PDF_Body_Footer_TotaleFattura.
    ''' </summary>
    Private Sub PDF_Body_Footer(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As AnagraficaElementi)
        Try
            Dim TestoStyle_Titolo As New Text.Style(New Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim TestoStyle_Contenuto As New Text.Style(New Graphics.Font("Arial", 9), Brushes.Black)

            PDF_Body_Footer_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one 50-unit-high row to TableDati with four boxes: VAT summary at 33 percent,
    ''' instalments at 42, total caption at 10 and total value at 15. The VAT box computes TotaleIVA
    ''' from ElencoImponibili, and both the computed instalments and the printed total depend on it,
    ''' so the VAT block must run first.
    ''' </summary>
    Private Sub PDF_Body_Footer_TotaleFattura(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As AnagraficaElementi)
        Try
            Dim TestoTotaleStyle_Titolo As New Text.Style(New Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim TestoTotaleStyle_Contenuto As New Text.Style(New Graphics.Font("Arial", 8), Brushes.Black)
            ' The 4-point captions and 6-point values keep the VAT and instalment lists compact
            ' inside the 50-unit strip.
            Dim TestoStyle_Titolo10 As New Text.Style(New Graphics.Font("Arial", 4), Brushes.Black)
            Dim TestoStyle_Contenuto10 As New Text.Style(New Graphics.Font("Arial", 6), Brushes.Black)
            Dim Testo As IText

            Dim RiepiloghiIva As IRow = Table.AddRow
            ' A fixed height of 50 sets the size of the strip independently of how many VAT codes
            ' or instalments it lists.
            RiepiloghiIva.Height = New FixedHeight(50)

            '************************
            '** IMPONIBILI E TOTALE IVA *
            '************************
            Dim CellaBordata As ICell = RiepiloghiIva.AddCell
            CellaBordata.Width = New RelativeWidth(33)
            CellaBordata.Borders.Top = New Border(Pens.Black)
            CellaBordata.Borders.Left = New Border(Pens.Black)
            CellaBordata.Borders.Bottom = New Border(Pens.Black)
            CellaBordata.Paddings.Vertical = 1
            CellaBordata.Paddings.Horizontal = 1
            CellaBordata.Alignment.Vertical = Alignment.Top
            Dim TableElencoIva As ITable = CellaBordata.AddTable

            ' Caption row of the VAT box, with widths 50, 25 and 25 for description, taxable
            ' amount and tax.
            Dim RowElencoIva As IRow = TableElencoIva.AddRow
            Dim CellaElencoIva As ICell = RowElencoIva.AddCell
            CellaElencoIva.Paddings.Vertical = 1
            CellaElencoIva.Paddings.Horizontal = 1
            CellaElencoIva.Width = New RelativeWidth(50)
            Dim TestoElencoIva As IText = CellaElencoIva.AddText()
            TestoElencoIva.Style = TestoStyle_Titolo10
            If Language.ContainsKey("htpdoc_iva") Then
                TestoElencoIva.AddContent(Language("htpdoc_iva"))
            Else
                TestoElencoIva.AddContent("iva")
            End If

            CellaElencoIva = RowElencoIva.AddCell
            CellaElencoIva.Paddings.Vertical = 1
            CellaElencoIva.Paddings.Horizontal = 1
            CellaElencoIva.Width = New RelativeWidth(25)
            TestoElencoIva = CellaElencoIva.AddText()
            TestoElencoIva.Alignment.Horizontal = Alignment.Left
            TestoElencoIva.Style = TestoStyle_Titolo10
            If Language.ContainsKey("htpdoc_imponibile") Then
                TestoElencoIva.AddContent(Language("htpdoc_imponibile"))
            Else
                TestoElencoIva.AddContent("imponibile")
            End If

            CellaElencoIva = RowElencoIva.AddCell
            CellaElencoIva.Paddings.Vertical = 1
            CellaElencoIva.Paddings.Horizontal = 1
            CellaElencoIva.Width = New RelativeWidth(25)
            TestoElencoIva = CellaElencoIva.AddText()
            TestoElencoIva.Alignment.Horizontal = Alignment.Center
            TestoElencoIva.Style = TestoStyle_Titolo10
            If Language.ContainsKey("htpdoc_imposta") Then
                TestoElencoIva.AddContent(Language("htpdoc_imposta"))
            Else
                TestoElencoIva.AddContent("imposta")
            End If

            ' ELENCO IMPONIBILI - IMPOSTE
            Dim TotaleIVA As Decimal = 0

            ' Stampo le esenzioni Iva
            Dim Esenzione As DichiarazioneEsenzione = Nothing

            Dim FunzioniModalitaPagamento As FunzioniModalitaPagamento

            ' Hashtable enumeration has no defined order, so VAT codes appear in hash order, not
            ' in the order the lines used them.
            If Not ElencoImponibili Is Nothing Then
                Dim Enumeratore As IDictionaryEnumerator = ElencoImponibili.GetEnumerator()
                While Enumeratore.MoveNext()
                    ' Codes that are empty after trimming are skipped: no row, and their amount
                    ' adds nothing to TotaleIVA.
                    If (Not Enumeratore.Key.ToString Is Nothing AndAlso Enumeratore.Key.ToString.Trim <> "") Then
                        RowElencoIva = TableElencoIva.AddRow
                        CellaElencoIva = RowElencoIva.AddCell
                        CellaElencoIva.Paddings.Vertical = 1
                        CellaElencoIva.Paddings.Horizontal = 1
                        CellaElencoIva.Width = New RelativeWidth(50)
                        TestoElencoIva = CellaElencoIva.AddText
                        TestoElencoIva.Alignment.Horizontal = Alignment.Left
                        TestoElencoIva.Style = TestoStyle_Contenuto10

                        'Recupero il codice IVA di riferimento per la descrizione aggiuntiva
                        Dim DescAgg As String = Utility.GetCodeValue(DBData, "an_assogiva", Enumeratore.Key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True) & ""
                        If DescAgg.Trim <> "" Then
                            TestoElencoIva.AddRichContent(Enumeratore.Key.ToString & " - " & DescAgg & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", Enumeratore.Key, "CODICE", "DESCRIZIONE", True))
                        Else
                            TestoElencoIva.AddContent(Enumeratore.Key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Enumeratore.Key, "CODICE", "DESCRIZIONE", True))
                        End If

                        Dim Imponibile As Decimal = Enumeratore.Value
                        ' The rate comes from the ALIQUOTA column for the same code; tax is
                        ' computed once per VAT group on the summed taxable amount, not line by
                        ' line.
                        Dim PercIVA As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Enumeratore.Key, "CODICE", "ALIQUOTA", True)
                        ' Tax is the taxable amount divided by 100, times the rate, rounded to two
                        ' decimals with midpoints away from zero: 12.50 at 5 percent gives 0.625
                        ' and prints 0.63, while 1000.00 at 22 percent gives 220.00.
                        Dim ValoreIva As Decimal = Math.Round((Imponibile / 100) * PercIVA, 2, MidpointRounding.AwayFromZero)

                        ' Running total of group taxes, later used for the computed instalments
                        ' and the grand total.
                        TotaleIVA += ValoreIva

                        'Stampo Importo Imponibile
                        CellaElencoIva = RowElencoIva.AddCell
                        CellaElencoIva.Paddings.Vertical = 1
                        CellaElencoIva.Paddings.Horizontal = 1
                        CellaElencoIva.Width = New RelativeWidth(25)
                        TestoElencoIva = CellaElencoIva.AddText
                        TestoElencoIva.Alignment.Horizontal = Alignment.Right
                        TestoElencoIva.Style = TestoStyle_Contenuto10
                        TestoElencoIva.AddContent(Imponibile.ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))


                        'Stampo Importo Imposta
                        CellaElencoIva = RowElencoIva.AddCell
                        CellaElencoIva.Paddings.Vertical = 1
                        CellaElencoIva.Paddings.Horizontal = 1
                        CellaElencoIva.Width = New RelativeWidth(25)
                        TestoElencoIva = CellaElencoIva.AddText
                        TestoElencoIva.Alignment.Horizontal = Alignment.Right
                        TestoElencoIva.Style = TestoStyle_Contenuto10
                        TestoElencoIva.AddContent(ValoreIva.ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                    End If
                End While

            End If

            ' An exemption declaration is loaded only for a positive EsenzioneIva key; when its
            ' Codice is positive, its note is printed as a full-width row below the VAT groups.
            If TestataFattura.EsenzioneIva > 0 Then
                Esenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            End If

            ' CHIUSURA TABELLA
            If Esenzione.Codice > 0 Then
                RowElencoIva = TableElencoIva.AddRow
                CellaElencoIva = RowElencoIva.AddCell
                CellaElencoIva.Paddings.Vertical = 1
                CellaElencoIva.Paddings.Horizontal = 1
                CellaElencoIva.Width = New RelativeWidth(100)
                TestoElencoIva = CellaElencoIva.AddText
                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                TestoElencoIva.Style = TestoTotaleStyle_Contenuto
                TestoElencoIva.AddContent(Esenzione.Nota)
            End If

            ' Instalments box, 42 percent wide, with its own nested table whose first row is the
            ' caption.
            CellaBordata = RiepiloghiIva.AddCell
            CellaBordata.Width = New RelativeWidth(42)
            CellaBordata.Borders.Top = New Border(Pens.Black)
            CellaBordata.Borders.Left = New Border(Pens.Black)
            CellaBordata.Borders.Bottom = New Border(Pens.Black)
            CellaBordata.Paddings.Vertical = 1
            CellaBordata.Paddings.Horizontal = 1
            CellaBordata.Alignment.Vertical = Alignment.Top
            TableElencoIva = CellaBordata.AddTable

            RowElencoIva = TableElencoIva.AddRow
            CellaElencoIva = RowElencoIva.AddCell
            CellaElencoIva.Paddings.Vertical = 1
            CellaElencoIva.Paddings.Horizontal = 1
            CellaElencoIva.Width = New RelativeWidth(100)
            TestoElencoIva = CellaElencoIva.AddText()
            TestoElencoIva.Alignment.Horizontal = Alignment.Left
            TestoElencoIva.Style = TestoStyle_Titolo10
            If Language.ContainsKey("htpdoc_scadenze") Then
                TestoElencoIva.AddContent(Language("htpdoc_scadenze"))
            Else
                TestoElencoIva.AddContent("scadenze")
            End If

            FunzioniModalitaPagamento = New FunzioniModalitaPagamento(Login)
            Dim SenzaPotere1 As Integer = 1
            ' Instalments are listed only for an invoice with a positive key; otherwise this box
            ' shows just its caption.
            If TestataFattura.Chiave > 0 Then

                Dim SqlAcconto As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
                Dim cmdAcconto As New OdbcCommand(SqlAcconto, DBData)
                cmdAcconto.Parameters.AddWithValue("CHIAVEFATTURA", TestataFattura.Chiave)
                ' SUM over no rows returns DBNull, which is read as 0 down payments.
                Dim TOTALE_ACCONTI As Object = cmdAcconto.ExecuteScalar
                Dim ValoreTotaleAcconti As Decimal = 0
                If TOTALE_ACCONTI IsNot DBNull.Value Then
                    ValoreTotaleAcconti = CDec(TOTALE_ACCONTI)
                End If

                'PRELEVO LE SCADENZE DELLA FATTURA
                Dim ElencoScadenze As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                If Not ElencoScadenze Is Nothing AndAlso ElencoScadenze.Count > 0 Then
                    Dim DatiScadenza As FunzioniFattureVendita.ScadenzaFatturaVendita
                    ' Always true here, because the outer check already requires a non-empty list.
                    If ElencoScadenze.Count >= 1 Then

                        RowElencoIva = TableElencoIva.AddRow
                        CellaElencoIva = RowElencoIva.AddCell
                        CellaElencoIva.Paddings.Vertical = 1
                        CellaElencoIva.Paddings.Horizontal = 1
                        ' First-row cells are 34 percent wide and those of rows 2 and 3 are 33.
                        CellaElencoIva.Width = New RelativeWidth(34)
                        TestoElencoIva = CellaElencoIva.AddText()
                        TestoElencoIva.Alignment.Horizontal = Alignment.Left
                        TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                        DatiScadenza = CType(ElencoScadenze(0), ScadenzaFatturaVendita)
                        ' A negative amount is printed as its positive value through
                        ' Decimal.Negate. Stored amounts use N in the current culture, while
                        ' computed instalments below use en-US.
                        If DatiScadenza.Importo < 0 Then
                            TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(DatiScadenza.Importo).ToString("N"))
                        Else
                            TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & DatiScadenza.Importo.ToString("N"))
                        End If

                        ' Each row's second and third cells take the items three and six positions
                        ' later, or a single space, so every row has three cells.
                        If ElencoScadenze.Count >= 4 Then
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(34)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                            DatiScadenza = CType(ElencoScadenze(3), ScadenzaFatturaVendita)
                            If DatiScadenza.Importo < 0 Then
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(DatiScadenza.Importo).ToString("N"))
                            Else
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & DatiScadenza.Importo.ToString("N"))
                            End If
                        Else
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(34)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                            TestoElencoIva.AddContent(" ")
                        End If

                        If ElencoScadenze.Count >= 7 Then
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(34)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                            DatiScadenza = CType(ElencoScadenze(6), ScadenzaFatturaVendita)
                            If DatiScadenza.Importo < 0 Then
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(DatiScadenza.Importo).ToString("N"))
                            Else
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & DatiScadenza.Importo.ToString("N"))
                            End If

                        Else
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(34)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                            TestoElencoIva.AddContent(" ")
                        End If

                    End If

                    ' Row 2 exists only from two instalments on, with items 1, 4 and 7.
                    If ElencoScadenze.Count >= 2 Then
                        RowElencoIva = TableElencoIva.AddRow
                        CellaElencoIva = RowElencoIva.AddCell
                        CellaElencoIva.Paddings.Vertical = 1
                        CellaElencoIva.Paddings.Horizontal = 1
                        CellaElencoIva.Width = New RelativeWidth(33)
                        TestoElencoIva = CellaElencoIva.AddText()
                        TestoElencoIva.Alignment.Horizontal = Alignment.Left
                        TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                        DatiScadenza = CType(ElencoScadenze(1), ScadenzaFatturaVendita)
                        If DatiScadenza.Importo < 0 Then
                            TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(DatiScadenza.Importo).ToString("N"))
                        Else
                            TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & DatiScadenza.Importo.ToString("N"))
                        End If

                        If ElencoScadenze.Count >= 5 Then
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(33)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                            DatiScadenza = CType(ElencoScadenze(4), ScadenzaFatturaVendita)
                            If DatiScadenza.Importo < 0 Then
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(DatiScadenza.Importo).ToString("N"))
                            Else
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & DatiScadenza.Importo.ToString("N"))
                            End If


                        Else
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(33)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10 'il font più piccolo

                            TestoElencoIva.AddContent(" ")
                        End If

                        If ElencoScadenze.Count >= 8 Then
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(33)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                            DatiScadenza = CType(ElencoScadenze(7), ScadenzaFatturaVendita)
                            If DatiScadenza.Importo < 0 Then
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(DatiScadenza.Importo).ToString("N"))
                            Else
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & DatiScadenza.Importo.ToString("N"))
                            End If


                        Else
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(33)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                            TestoElencoIva.AddContent(" ")
                        End If
                    End If

                    'RIGA 3
                    If ElencoScadenze.Count >= 3 Then
                        RowElencoIva = TableElencoIva.AddRow
                        CellaElencoIva = RowElencoIva.AddCell
                        CellaElencoIva.Paddings.Vertical = 1
                        CellaElencoIva.Paddings.Horizontal = 1
                        CellaElencoIva.Width = New RelativeWidth(33)
                        TestoElencoIva = CellaElencoIva.AddText()
                        TestoElencoIva.Alignment.Horizontal = Alignment.Left
                        TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                        DatiScadenza = CType(ElencoScadenze(2), ScadenzaFatturaVendita)
                        If DatiScadenza.Importo < 0 Then
                            TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(DatiScadenza.Importo).ToString("N"))
                        Else
                            TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & DatiScadenza.Importo.ToString("N"))
                        End If

                        If ElencoScadenze.Count >= 6 Then
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(33)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                            DatiScadenza = CType(ElencoScadenze(5), ScadenzaFatturaVendita)
                            If DatiScadenza.Importo < 0 Then
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(DatiScadenza.Importo).ToString("N"))
                            Else
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & DatiScadenza.Importo.ToString("N"))

                            End If
                        Else
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(33)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                            TestoElencoIva.AddContent(" ")
                        End If

                        If ElencoScadenze.Count >= 9 Then
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(33)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                            DatiScadenza = CType(ElencoScadenze(8), ScadenzaFatturaVendita)
                            If DatiScadenza.Importo < 0 Then
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(DatiScadenza.Importo).ToString("N"))
                            Else
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & DatiScadenza.Importo.ToString("N"))
                            End If

                        Else
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(33)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                            TestoElencoIva.AddContent(" ")
                        End If
                    End If
                Else 'NEL CASO IN CUI NON ABBIA ANCORA UNA FATTURA (PERTANTO NON ESISTE LA CHIAVE FATTURA), MI COSTRUISCO LE SCADENZE
                    ' Reached for an invoice with a positive key but no stored instalments: they
                    ' are computed from the invoice date, the payment method, the total minus down
                    ' payments and TotaleIVA, using the holder's financial attributes. A total of
                    ' 1000.00 with 200.00 paid in advance passes 800.00.
                    Dim ElencoScadenzeCalcolate As ArrayList = FunzioniModalitaPagamento.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - ValoreTotaleAcconti, TotaleIVA, Intestatario.AttributiFinanziari)
                    If Not ElencoScadenzeCalcolate Is Nothing AndAlso ElencoScadenzeCalcolate.Count > 0 Then
                        Dim DatiScadenza As Scadenza
                        ' The computed list follows the same column-filled three-by-three layout
                        ' as the stored one.
                        If ElencoScadenzeCalcolate.Count >= 1 Then

                            RowElencoIva = TableElencoIva.AddRow
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(34)
                            TestoElencoIva = CellaElencoIva.AddText()
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo


                            DatiScadenza = CType(ElencoScadenzeCalcolate(0), Scadenza)
                            ' Computed instalments show rate plus its VAT share, so 400.00 plus
                            ' 88.00 prints as "488.00" in en-US format.
                            TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (DatiScadenza.ValoreRata + DatiScadenza.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                            If ElencoScadenzeCalcolate.Count >= 4 Then
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(34)
                                TestoElencoIva = CellaElencoIva.AddText()
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo


                                DatiScadenza = CType(ElencoScadenzeCalcolate(3), Scadenza)
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (DatiScadenza.ValoreRata + DatiScadenza.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(34)
                                TestoElencoIva = CellaElencoIva.AddText()
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                                TestoElencoIva.AddContent(" ")
                            End If

                            If ElencoScadenzeCalcolate.Count >= 7 Then
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(34)
                                TestoElencoIva = CellaElencoIva.AddText()
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo


                                DatiScadenza = CType(ElencoScadenzeCalcolate(6), Scadenza)
                                TestoElencoIva.AddContent(Date.ParseExact(CType(DatiScadenza.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (DatiScadenza.ValoreRata + DatiScadenza.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(34)
                                TestoElencoIva = CellaElencoIva.AddText()
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo


                                TestoElencoIva.AddContent(" ")
                            End If
                        End If

                        If ElencoScadenzeCalcolate.Count >= 2 Then
                            RowElencoIva = TableElencoIva.AddRow
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(33)
                            TestoElencoIva = CellaElencoIva.AddText
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo


                            Dim ScadenzaCorrente As Scadenza = CType(ElencoScadenzeCalcolate(1), Scadenza)
                            TestoElencoIva.AddContent(Date.ParseExact(CType(ScadenzaCorrente.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                            If ElencoScadenzeCalcolate.Count >= 5 Then
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(33)
                                TestoElencoIva = CellaElencoIva.AddText
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo


                                ScadenzaCorrente = CType(ElencoScadenzeCalcolate(4), Scadenza)
                                TestoElencoIva.AddContent(Date.ParseExact(CType(ScadenzaCorrente.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(33)
                                TestoElencoIva = CellaElencoIva.AddText
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo


                                TestoElencoIva.AddContent(" ")
                            End If

                            If ElencoScadenzeCalcolate.Count >= 8 Then
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(33)
                                TestoElencoIva = CellaElencoIva.AddText
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo


                                ScadenzaCorrente = CType(ElencoScadenzeCalcolate(7), Scadenza)
                                TestoElencoIva.AddContent(Date.ParseExact(CType(ScadenzaCorrente.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                            Else
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(33)
                                TestoElencoIva = CellaElencoIva.AddText()
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10 'il font più piccolo


                                TestoElencoIva.AddContent(" ")
                            End If
                        End If

                        If ElencoScadenzeCalcolate.Count >= 3 Then
                            RowElencoIva = TableElencoIva.AddRow
                            CellaElencoIva = RowElencoIva.AddCell
                            CellaElencoIva.Paddings.Vertical = 1
                            CellaElencoIva.Paddings.Horizontal = 1
                            CellaElencoIva.Width = New RelativeWidth(33)
                            TestoElencoIva = CellaElencoIva.AddText
                            TestoElencoIva.Alignment.Horizontal = Alignment.Left
                            TestoElencoIva.Style = TestoStyle_Contenuto10 'il font più piccolo


                            Dim ScadenzaCorrente As Scadenza = CType(ElencoScadenzeCalcolate(2), Scadenza)
                            TestoElencoIva.AddContent(Date.ParseExact(CType(ScadenzaCorrente.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                            If ElencoScadenzeCalcolate.Count >= 6 Then
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(33)
                                TestoElencoIva = CellaElencoIva.AddText
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo


                                ScadenzaCorrente = CType(ElencoScadenzeCalcolate(5), Scadenza)
                                TestoElencoIva.AddContent(Date.ParseExact(CType(ScadenzaCorrente.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(33)
                                TestoElencoIva = CellaElencoIva.AddText
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo


                                TestoElencoIva.AddContent(" ")
                            End If

                            If ElencoScadenzeCalcolate.Count >= 9 Then
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(33)
                                TestoElencoIva = CellaElencoIva.AddText
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo


                                ScadenzaCorrente = CType(ElencoScadenzeCalcolate(8), Scadenza)
                                TestoElencoIva.AddContent(Date.ParseExact(CType(ScadenzaCorrente.DataScadenza, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaCorrente.ValoreRata + ScadenzaCorrente.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                CellaElencoIva = RowElencoIva.AddCell
                                CellaElencoIva.Paddings.Vertical = 1
                                CellaElencoIva.Paddings.Horizontal = 1
                                CellaElencoIva.Width = New RelativeWidth(33)
                                TestoElencoIva = CellaElencoIva.AddText
                                TestoElencoIva.Alignment.Horizontal = Alignment.Left
                                TestoElencoIva.Style = TestoStyle_Contenuto10  'il font più piccolo

                                TestoElencoIva.AddContent(" ")
                            End If
                        End If
                    End If
                End If
            End If

            ' Total caption and value print only for a positive invoice key; otherwise two blank
            ' bordered boxes keep the four-box row complete.
            If TestataFattura.Chiave > 0 Then
                'Primo riquadro totale
                CellaBordata = RiepiloghiIva.AddCell
                CellaBordata.Width = New RelativeWidth(10)
                CellaBordata.Borders.Top = New Border(Pens.Black)
                CellaBordata.Borders.Left = New Border(Pens.Black)
                CellaBordata.Borders.Bottom = New Border(Pens.Black)
                CellaBordata.Paddings.Vertical = 3
                CellaBordata.Paddings.Horizontal = 3
                CellaBordata.Alignment.Vertical = Alignment.Top
                Testo = CellaBordata.AddText()
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = TestoTotaleStyle_Titolo
                ' The caption uses the plain key "totale", not an htpdoc_ key, and is followed by
                ' ": ".
                If Language.ContainsKey("totale") Then
                    Testo.AddContent(Language("totale"))
                Else
                    Testo.AddContent("totale")
                End If
                Testo.AddContent(": ")

                CellaBordata = RiepiloghiIva.AddCell
                CellaBordata.Width = New RelativeWidth(15)
                CellaBordata.Borders.Top = New Border(Pens.Black)
                CellaBordata.Borders.Right = New Border(Pens.Black)
                CellaBordata.Borders.Bottom = New Border(Pens.Black)
                CellaBordata.Paddings.Vertical = 3
                CellaBordata.Paddings.Horizontal = 3
                CellaBordata.Alignment.Vertical = Alignment.Top
                Testo = CellaBordata.AddText()
                Testo.Alignment.Horizontal = Alignment.Center
                Testo.Style = TestoTotaleStyle_Contenuto
                ' The total is the header Totale plus the VAT computed above, prefixed by the
                ' currency code: Totale 1000.00 with TotaleIVA 220.00 prints the currency followed
                ' by "1,220.00". Down payments are not subtracted here.
                Testo.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(CType(TestataFattura.Totale + TotaleIVA, String)).ToString("N2", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
            Else
                'Primo riquadro totale
                CellaBordata = RiepiloghiIva.AddCell
                CellaBordata.Width = New RelativeWidth(10)
                CellaBordata.Borders.Top = New Border(Pens.Black)
                CellaBordata.Borders.Left = New Border(Pens.Black)
                CellaBordata.Borders.Bottom = New Border(Pens.Black)
                CellaBordata.Paddings.Vertical = 3
                CellaBordata.Paddings.Horizontal = 3
                CellaBordata.Alignment.Vertical = Alignment.Top
                Testo = CellaBordata.AddText()
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = TestoTotaleStyle_Titolo
                Testo.AddContent(" ")

                CellaBordata = RiepiloghiIva.AddCell
                CellaBordata.Width = New RelativeWidth(15)
                CellaBordata.Borders.Top = New Border(Pens.Black)
                CellaBordata.Borders.Right = New Border(Pens.Black)
                CellaBordata.Borders.Bottom = New Border(Pens.Black)
                CellaBordata.Paddings.Vertical = 3
                CellaBordata.Paddings.Horizontal = 3
                CellaBordata.Alignment.Vertical = Alignment.Top
                Testo = CellaBordata.AddText()
                Testo.Alignment.Horizontal = Alignment.Center
                Testo.Style = TestoTotaleStyle_Contenuto
                Testo.AddContent(" ")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region 'Corpo

#End Region 'Funzioni pubbliche

End Class 'BrataLor_FatturaVendita
