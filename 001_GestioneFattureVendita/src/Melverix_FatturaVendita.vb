' Builds one sales invoice as a single A4 PDF and returns a value derived from the published file
' path. GeneraStampa opens one ODBC connection, loads the invoice head and its holder, and picks
' an Italian or English label dictionary into the Language field. PDF then lays down the page
' header, the page footer and a body container, which the PDF_Body_* chain fills using that same
' connection and dictionary. The body is one outer table: a repeating heading with document and
' address data, the rows table with references and notes, and a totals row with VAT summary,
' deadlines and grand total. Each drawing method logs and swallows its own exceptions, so one
' failing section does not stop the file from being published.
Imports System.Data.Odbc
Imports Siberix

''' <summary>
''' Keeps the login and the kernel helpers built from it for the life of the instance. Language is
''' replaced on every GeneraStampa call and read by nearly every drawing method, so two prints must
''' not run at the same time on one instance, or one invoice could be labelled with the other's
''' dictionary. No drawing method may run before GeneraStampa has set Language.
''' </summary>
Public Class Melverix_FatturaVendita

    ''' <summary>
    ''' Supplies the company database connection string used by GeneraStampa and the user name
    ''' passed to every LogRecord call in the catch blocks, so all errors logged here are attributed
    ''' to the user who asked for the print.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper used for the label dictionary, report and image paths, code-to-description
    ''' lookups, date validation, error logging and the final CryptData call on the output path; it
    ''' is created once from the same Login as the kernel helpers.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label dictionary set by GeneraStampa before any drawing starts. Each lookup first calls
    ''' ContainsKey and falls back to a hardcoded text, so a key missing from the dictionary prints
    ''' the default instead of throwing a key-not-found error.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Location handed to Utility.GetDictionary together with the language code; it is stored once
    ''' by the constructor and reused for every print made through this instance.
    ''' </summary>
    Private IndirizzoDictionary As String

    ''' <summary>
    ''' The three kernel helpers are built once in the constructor with the same Login, so all
    ''' invoice, holder and registry lookups share the user context of that login.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche

    ''' <summary>
    ''' Stores the login and the dictionary location and builds all helpers up front; nothing is
    ''' read from the database here, so a bad connection string only surfaces later, when
    ''' GeneraStampa opens the connection and its catch block logs the failure.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)

        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue

        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

    End Sub

    ''' <summary>
    ''' Produces the PDF for the invoice whose key is ChiaveFattura and returns the CryptData value
    ''' of its full path, or an empty string when any step up to publishing throws. Callers should
    ''' treat an empty string as failure; errors inside the drawing methods are logged there and do
    ''' not reach this catch, so a non-empty result can still come from a partly drawn document.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String

        ' Declared outside the Try so the Finally block can still see and close it when opening or
        ' any later step throws.
        Dim DBData As New OdbcConnection

        Try

            ' Sets the function's default return value before anything can fail; the explicit
            ' Return statements in both the success path and the catch override it.
            GeneraStampa = ""
            'Apertura connessione
            DBData.ConnectionString = Login.DBAziendaString
            ' The single connection opened here is passed ByRef to every drawing method that reads
            ' data, so all queries for one print share it; it must remain open until the report
            ' has been built.
            DBData.Open()

            'Recupero dati testata
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            ' A head with a key of zero or less is treated as not found; throwing jumps straight
            ' to the catch, so no file is created and the caller receives an empty string.
            TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

            'Recupero anagrafica cliente fatturazione
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData,
                                                                                                                          TestataFattura.IntestatarioOriginale,
                                                                                                                          PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.TuttiBusiness,
                                                                                                                          False, False, False, False, False)

            ' Nation 0 counts as domestic here. For example, a holder with Nazione 0 or 82 gets
            ' the "it" dictionary, while any other positive or negative value gets "en". The same
            ' nation value later decides the footer note and whether the customs tariff line may
            ' be printed.
            If Intestatario.Nazione <> 0 AndAlso
                Intestatario.Nazione <> 82 Then 'id:82 nazione italia

                Language = Utility.GetDictionary("en", IndirizzoDictionary, TelnoVan.TelnoVan.TypeDictionary.APPLICATION)
            Else

                Language = Utility.GetDictionary("it", IndirizzoDictionary, TelnoVan.TelnoVan.TypeDictionary.APPLICATION)

            End If

            'Creazione report
            Dim NomeFile As String
            ' Path separators are replaced so the invoice number cannot create subfolders. For
            ' example, a number "12/A\B" becomes "12-A-B", and the name is "FTV_12-A-B_" followed
            ' by the DataFattura digits and ".pdf". Two prints of the same invoice therefore
            ' target the same file name in the report folder.
            NomeFile = "FTV_" & TestataFattura.NumeroFattura.Replace("/", "-").Replace("\", "-") & "_" & TestataFattura.DataFattura & ".pdf"

            'Aggiunta report
            Dim PathReport As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Report)

            ' One report object collects the whole document. Its section, header, footer and body
            ' are attached by PDF before Publish writes it out in one step.
            Dim Report As New Report.Report()

            'Costruzione report
            PDF(DBData, Report, TestataFattura, Intestatario)

            'Generazione file
            Report.Publish(PathReport & NomeFile, Siberix.Report.FileFormat.Pdf)

            ' Closed before returning on success; the Finally block closes it only when an
            ' exception left it open, so the connection is not closed twice.
            DBData.Close()

            ' The caller receives CryptData applied to the full output path rather than the raw
            ' path itself, so whatever reads the result must be able to handle that value.
            Return Utility.CryptData(PathReport & NomeFile)

        Catch ex As Exception

            ' Logs the exception against the login's user and returns an empty string; the Finally
            ' block still runs afterwards and closes the connection.
            Utility.LogRecord(ex, Login.Utente)

            Return ""
        Finally

            ' Covers failures that happen after Open succeeded, such as a missing invoice head or
            ' a failed Publish, so the connection is not left open when the method exits early.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function

#Region "Create PDF"

    ''' <summary>
    ''' Builds the document skeleton in a fixed order: an A4 portrait section, then the repeating
    ''' page header, the page footer with page numbers, and finally a body container that PDF_Body
    ''' fills. Any exception is logged here, so the caller still publishes whatever part of the
    ''' document was added before the failure.
    ''' </summary>
    Private Sub PDF(ByRef DBData As OdbcConnection, ByRef Report As Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            'Creazione sezione
            Dim Section As Report.Section.ISection
            ' Only one section is created per invoice, so the page size, page orientation and page
            ' numbering all apply to every page of the document.
            Section = Report.AddSection()
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            'Creazione header
            PDF_Header(Section)

            'Creazione footer
            PDF_Footer(Section, TestataFattura, Intestatario)

            'Aggiunta contenitore body
            Dim ContainerDDT As Report.IContainer = Section.AddContainer("ContainerDati")

            'Creazione body
            PDF_Body(DBData, ContainerDDT, TestataFattura, Intestatario)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Draws the fixed company block at the top of every page: two optional logos, then the company
    ''' name, address and contacts at fixed coordinates. Nothing here depends on the invoice being
    ''' printed.
    ''' </summary>
    Private Sub PDF_Header(ByRef Section As Report.Section.ISection)

        Try

            'Creazione stili di testo
            Dim Sty As New Report.Text.Style(New Graphics.Font("Arial", 12.0!, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyPiccolo As New Report.Text.Style(New Graphics.Font("Arial", 7.0!), Graphics.Brushes.Black)

            'Aggiunta header
            Dim Header As Report.Section.IHeader
            Header = Section.AddHeader()
            ' Marked to repeat, so the logos and company data are drawn on every page of the
            ' section, not just the first.
            Header.Repeat = True
            Header.Height = 40.0

            ' Both logo paths come from the generic images folder. A missing file is simply
            ' skipped through the File.Exists check, and the text blocks at x 220 and 390 keep
            ' their positions whether or not the images appear.
            Dim Path As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Images_GENERIC, "GENERIC", "", "", 0, "") & "renault.png"

            Dim Txt As Report.Text.IText

            If System.IO.File.Exists(Path) = True Then

                Dim LogoRenault As New Graphics.Image(Path)
                ' The first logo is placed at x 20 and forced to 127 by 40; the second starts at x
                ' 150. A larger image is scaled into these fixed boxes rather than shifting the
                ' text that follows.
                Dim ImageRenault As Report.IImage = Header.AddImage(LogoRenault, 20, 10)
                ImageRenault.Width = New Report.FixedWidth(127.0!)
                ImageRenault.Height = New Report.FixedHeight(40.0!)

            End If

            ' The Path variable is reused for the second image; each file is checked on its own,
            ' so either logo can be present without the other.
            Path = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Images_GENERIC, "GENERIC", "", "", 0, "") & "dacia.jpg"

            If System.IO.File.Exists(Path) = True Then

                Dim LogoDacia As New Graphics.Image(Path)
                Dim ImageDacia As Report.IImage = Header.AddImage(LogoDacia, 150, 10)
                ImageDacia.Width = New Report.FixedWidth(53.0!)
                ImageDacia.Height = New Report.FixedHeight(40.0!)

            End If

            'Aggiunta nome azienda
            Txt = Header.AddText(220, 12)
            ' The company name is drawn in the 12-point bold style; the address and contact blocks
            ' below use the 7-point style at y 27, one line under the name.
            Txt.Style = Sty
            Txt.Alignment = Report.TextAlignment.Left
            Txt.AddContent("ESEMPIO AUTORIPARAZIONI SPA")

            'Aggiunta Indirizzo    
            Txt = Header.AddText(220, 27)
            Txt.Style = StyPiccolo
            Txt.Alignment = Report.TextAlignment.Left
            Dim Indirizzo As String = "Corso Esempio 1 - 00000 Localita (XX)"
            Indirizzo &= Environment.NewLine & "C.F 00000000000"
            Indirizzo &= Environment.NewLine & "P.IVA IT 00000000000"
            Txt.AddContent(Indirizzo)

            'Aggiunta recapiti
            Txt = Header.AddText(390, 27)
            Txt.Style = StyPiccolo
            Txt.Alignment = Report.TextAlignment.Left
            Dim Recapito As String = ""
            Recapito &= "Tel: +39 000 0000000"
            Recapito &= Environment.NewLine & "Tel/Fax: +39 000 0000001"
            Recapito &= Environment.NewLine & "E-Mail: info@officina.example"
            Txt.AddContent(Recapito)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Adds the repeating page footer. It holds a light-gray top rule, an optional not-for-tax
    ''' notice for domestic invoices dated on or after the threshold in the condition, and the page
    ''' numbering attached to the whole section.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Report.Section.ISection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            'Creazione stili di testo
            Dim StyPiccolo As New Report.Text.Style(New Graphics.Font("Arial", 8.0!), Graphics.Brushes.Black)

            Dim Footer As Report.Section.IFooter
            Footer = Section.AddFooter()
            ' Repeat makes the footer appear on every page. Its height of 20 has to leave room for
            ' both the notice row and the page number drawn at offset 9.
            Footer.Repeat = True
            Footer.Height = 20

            Dim TableFooter As Report.Table.ITable
            ' The table is 575 units wide; its top border draws the separator line above the
            ' footer content on each page.
            TableFooter = Footer.AddTable(10, 0)
            TableFooter.Width = New Report.FixedWidth(575)
            TableFooter.Borders.Top = New Report.Border(Graphics.Pens.LightGray)

            ' Both conditions must hold: the holder's nation is 82 and DataFattura, compared as a
            ' number in yyyyMMdd form, is not earlier than the constant. A holder with nation 0
            ' gets Italian labels but never this notice, because this check tests for 82 exactly.
            If Intestatario.Nazione = 82 AndAlso
                TestataFattura.DataFattura >= 20190101 Then

                'Row principale pagina - RIGA FITTIZZIA X GESTIONE ACCORPAMENTO TABELLA IN PAGINE DISTINTE
                Dim RowAppo As Report.Table.IRow
                Dim CellAppo As Report.Table.ICell
                Dim TextCellAppo As Report.Text.IText

                ' The single row and cell carry only the notice text, aligned left and bottom, in
                ' the 8-point style shared with the page numbers.
                RowAppo = TableFooter.AddRow
                CellAppo = RowAppo.AddCell()
                CellAppo.Width = New Report.RelativeWidth(80.0)
                TextCellAppo = CellAppo.AddText
                TextCellAppo.Alignment.Horizontal = Report.Alignment.Left
                TextCellAppo.Alignment.Vertical = Report.Alignment.Bottom
                TextCellAppo.Style = StyPiccolo
                TextCellAppo.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")

            End If

            'Numerazione pagine
            Dim NumPagine As New Report.Section.PageNumbering
            ' The two placeholders are filled by the library's page numbering; the text is Italian
            ' regardless of which dictionary was chosen for the rest of the document.
            NumPagine.Template = "Pagina {0} di {1}"
            NumPagine.Style = StyPiccolo
            NumPagine.OffsetY = 9
            ' Continue False and SkipFirst False make this section number its pages itself,
            ' starting with the first page.
            NumPagine.Continue = False
            NumPagine.SkipFirst = False

            Section.PageNumbering = NumPagine

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Creates the full-width body table and fills it in two steps: the invoice data and rows, then
    ''' the totals row. The Hashtable created here is handed to both steps; only the totals step
    ''' receives the holder loaded in GeneraStampa.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, ByVal Container As Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            '##########################################################################################

            'Inserimento tabella body
            Dim TableBody As Report.Table.ITable
            ' The body table spans the whole container width, with 20 units of spacing on top and
            ' at the sides and 5 at the bottom, inside the area between the page header and the
            ' page footer.
            TableBody = Container.AddTable
            TableBody.Width = New Report.RelativeWidth(100)
            TableBody.Spacings.Top = 20.0
            TableBody.Spacings.Right = 20.0
            TableBody.Spacings.Left = 20.0
            TableBody.Spacings.Bottom = 5.0

            'SEZIONE DATI ########################################################################

            'Recupera dati
            Dim ListaImponibili As New Hashtable
            ' ListaImponibili is passed ByRef into the data step and then given to the totals
            ' step, so anything the data step stored in it would be visible when the totals are
            ' drawn.
            PDF_Body_Dati(DBData,
                          TableBody,
                          TestataFattura,
                          ListaImponibili)

            '##########################################################################################

            'Creazione tabella footer
            PDF_Body_TabellaFooter(DBData, TableBody, TestataFattura, ListaImponibili, Intestatario)

            '##########################################################################################

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Adds one row to the body table whose single cell holds an inner table. The heading and the
    ''' rows table are both attached to that inner table, so the heading becomes the inner table's
    ''' repeating header above the rows. The billing customer and the sale reason are loaded first;
    ''' a blank code for either throws.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As OdbcConnection,
                              ByVal TablePrincipale As Report.Table.ITable,
                              ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita,
                              ByRef ListaImponibili As Hashtable)

        Try

            'Creazione row principale pagina
            Dim RowDati As Report.Table.IRow = TablePrincipale.AddRow()
            ' The whole invoice data block lives in this single cell, so the inner table's header
            ' repeats whenever this cell continues onto another page.
            Dim CellDati As Report.Table.ICell = RowDati.AddCell()

            '-------------------------------------------------------------------------------

            'Creazione tabella interna
            Dim TableInterna As Report.Table.ITable = CellDati.AddTable
            ' Zero spacing lets the heading and the rows table sit flush against each other inside
            ' the cell.
            TableInterna.Spacings.All = 0

            '-------------------------------------------------------------------------------

            'Recuperi indirizzo legali e trasporto

            'Cliente fatturazione
            Dim ClienteFatt As PWKernel.FunzioniElementi.AnagraficaElementi
            ' Loads the same holder as GeneraStampa but with the second flag set to True, so this
            ' copy, not the one built in GeneraStampa, is used for the heading and the rows.
            ClienteFatt = FunzioniElementi.PrelevaAnagraficaElementi(DBData,
                                                                     TestataFattura.IntestatarioOriginale,
                                                                     PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.TuttiBusiness,
                                                                     False, True, False, False, False)

            ' Appending an empty string turns a Nothing code into "", so a missing code and a
            ' blank code are treated the same. Throwing here lands in this method's catch: neither
            ' the heading nor the rows are drawn, yet the totals row is still added by PDF_Body.
            If (ClienteFatt.Codice & "").Trim = "" Then

                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)

            End If

            'Recupera causale
            Dim ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita
            ' The sale reason decides whether the title reads as a credit note and whether line
            ' amounts print as zero in the rows table.
            ObjCausale = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)

            If (ObjCausale.Codice & "").Trim = "" Then

                Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)

            End If

            '#################################################################################################

            'Sezione intestatazione
            PDF_Body_Dati_Intestazione(DBData,
                                       TableInterna,
                                       TestataFattura,
                                       ClienteFatt,
                                       ObjCausale)

            '#################################################################################################

            'Creazione tabella interna con dati righe doc
            PDF_Body_Dati_RigheDoc(DBData,
                                   TableInterna,
                                   TestataFattura,
                                   ListaImponibili,
                                   ClienteFatt,
                                   ObjCausale)

            '#################################################################################################

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Fills the repeating header of the inner data table. The first row holds block 1 (title,
    ''' number, date, customer, reason, currency) at 40 percent and block 2 (billing and shipping
    ''' addresses) at 60 percent; block 3 below holds tax codes, payment and delivery terms, goods
    ''' data and the bank. The Intestatario parameter is the customer loaded in PDF_Body_Dati.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As OdbcConnection,
                                           ByRef TablePrincipale As Report.Table.ITable,
                                           ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita,
                                           ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi,
                                           ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)

        Try

            'Creazione stili di testo
            Dim Sty As New Report.Text.Style(New Graphics.Font("Arial", 12.0!, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyMedio As New Report.Text.Style(New Graphics.Font("Arial", 10.0!, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyPiccoloBold As New Report.Text.Style(New Graphics.Font("Arial", 8.0!, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyPiccolo As New Report.Text.Style(New Graphics.Font("Arial", 8.0!), Graphics.Brushes.Black)
            Dim StyMini As New Report.Text.Style(New Graphics.Font("Arial", 5.0!), Graphics.Brushes.Black)

            'Creazione header
            Dim HeaderPag As Report.Table.IHeader
            ' Using the table's header rather than an ordinary row makes all of this document data
            ' repeat on each page that the invoice rows spill onto.
            HeaderPag = TablePrincipale.Header
            HeaderPag.Repeat = True

            'Recuperi indirizzi
            Dim Txt As Report.Text.IText
            Dim CellAppo As Report.Table.ICell

            'Creazione cella esterna
            Dim CellEsterna As Report.Table.ICell
            ' A single header cell holds two stacked tables: TableIntestazione with blocks 1 and 2
            ' side by side, and TableBlocco3, added to the same cell afterwards, below them.
            CellEsterna = HeaderPag.AddCell()

            'Aggiunta tabella intestazione
            Dim TableIntestazione As Report.Table.ITable
            ' The top spacing of 10 separates the heading from the page header above it.
            TableIntestazione = CellEsterna.AddTable()
            TableIntestazione.Spacings.Top = 10

            '###########################################################################################
            'Primo blocco dati
            Dim RowBlocco1 As Report.Table.IRow
            Dim CellBlocco1 As Report.Table.ICell
            Dim TextCellBlocco1 As Report.Text.IText

            RowBlocco1 = TableIntestazione.AddRow

            CellBlocco1 = RowBlocco1.AddCell()
            ' The first cell takes 40 of the row's relative width and the block-2 cell added later
            ' takes 60, so the two blocks together fill the row.
            CellBlocco1.Width = New Report.RelativeWidth(40.0)
            CellBlocco1.Alignment.Vertical = Report.Alignment.Bottom
            TextCellBlocco1 = CellBlocco1.AddText
            TextCellBlocco1.Alignment.Horizontal = Report.Alignment.Left
            TextCellBlocco1.Style = Sty
            TextCellBlocco1.Paddings.Vertical = 3

            ' The title follows a fixed precedence: a credit-note reason wins even when PreFattura
            ' is set; otherwise a pre-invoice flag gives the pre-invoice title; all remaining
            ' cases print the plain invoice title.
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                If Language.ContainsKey("report_notaaccredito") Then
                    TextCellBlocco1.AddContent(Language.Item("report_notaaccredito"))
                Else
                    TextCellBlocco1.AddContent("CREDIT NOTE")
                End If
            ElseIf TestataFattura.PreFattura = True Then
                If Language.ContainsKey("report_prefatturavendita") Then
                    TextCellBlocco1.AddContent(Language.Item("report_prefatturavendita"))
                Else
                    TextCellBlocco1.AddContent("PREINVOICE")
                End If
            Else
                If Language.ContainsKey("report_fatturavendita") Then
                    TextCellBlocco1.AddContent(Language.Item("report_fatturavendita"))
                Else
                    TextCellBlocco1.AddContent("INVOICE")
                End If
            End If

            Dim TableBlocco1 As Report.Table.ITable
            ' The nested table below the title holds the labelled fields in rows of 40/35/25 and
            ' then 75/25; its left border and the cells' right borders draw the grid lines.
            TableBlocco1 = CellBlocco1.AddTable
            TableBlocco1.Borders.Left = New Report.Border(Graphics.Pens.LightGray)

            Dim RowTableBlocco1_1 As Report.Table.IRow
            Dim CellTableBlocco1_1 As Report.Table.ICell
            Dim TextCellTableBlocco1_1 As Report.Text.IText

            RowTableBlocco1_1 = TableBlocco1.AddRow
            CellTableBlocco1_1 = RowTableBlocco1_1.AddCell
            CellTableBlocco1_1.Paddings.Vertical = 2
            CellTableBlocco1_1.Paddings.Horizontal = 3
            CellTableBlocco1_1.Width = New Report.RelativeWidth(40.0)
            CellTableBlocco1_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco1_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)

            TextCellTableBlocco1_1 = CellTableBlocco1_1.AddText
            TextCellTableBlocco1_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco1_1.Style = StyMini

            ' Only the number and date captions change for credit notes; the customer caption in
            ' the third column stays the same for every document type.
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                If Language.ContainsKey("report_numeronota") Then
                    TextCellTableBlocco1_1.AddContent(Language.Item("report_numeronota"))
                Else
                    TextCellTableBlocco1_1.AddContent("NUMERO NOTA")
                End If
            Else
                If Language.ContainsKey("report_numerofattura") Then
                    TextCellTableBlocco1_1.AddContent(Language.Item("report_numerofattura"))
                Else
                    TextCellTableBlocco1_1.AddContent("NUMERO FATTURA")
                End If
            End If

            CellTableBlocco1_1 = RowTableBlocco1_1.AddCell
            CellTableBlocco1_1.Paddings.Vertical = 2
            CellTableBlocco1_1.Paddings.Horizontal = 3
            CellTableBlocco1_1.Width = New Report.RelativeWidth(35.0)
            CellTableBlocco1_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco1_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

            TextCellTableBlocco1_1 = CellTableBlocco1_1.AddText
            TextCellTableBlocco1_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco1_1.Style = StyMini

            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                If Language.ContainsKey("report_datanota") Then
                    TextCellTableBlocco1_1.AddContent(Language.Item("report_datanota"))
                Else
                    TextCellTableBlocco1_1.AddContent("DATA NOTA")
                End If
            Else
                If Language.ContainsKey("report_datafattura") Then
                    TextCellTableBlocco1_1.AddContent(Language.Item("report_datafattura"))
                Else
                    TextCellTableBlocco1_1.AddContent("DATA FATTURA")
                End If
            End If

            CellTableBlocco1_1 = RowTableBlocco1_1.AddCell
            CellTableBlocco1_1.Paddings.Vertical = 2
            CellTableBlocco1_1.Paddings.Horizontal = 3
            CellTableBlocco1_1.Width = New Report.RelativeWidth(25.0)
            CellTableBlocco1_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco1_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

            TextCellTableBlocco1_1 = CellTableBlocco1_1.AddText
            TextCellTableBlocco1_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco1_1.Style = StyMini
            If Language.ContainsKey("report_cliente") Then
                TextCellTableBlocco1_1.AddContent(Language.Item("report_cliente"))
            Else
                TextCellTableBlocco1_1.AddContent("CLIENTE")
            End If

            ' Value row matching the caption row above it: invoice number, formatted date and
            ' holder code, in the larger bold style.
            RowTableBlocco1_1 = TableBlocco1.AddRow
            CellTableBlocco1_1 = RowTableBlocco1_1.AddCell
            CellTableBlocco1_1.Paddings.Vertical = 2
            CellTableBlocco1_1.Paddings.Horizontal = 3
            CellTableBlocco1_1.Width = New Report.RelativeWidth(40.0)
            CellTableBlocco1_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

            TextCellTableBlocco1_1 = CellTableBlocco1_1.AddText
            TextCellTableBlocco1_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco1_1.Style = StyMedio
            TextCellTableBlocco1_1.AddContent(TestataFattura.NumeroFattura)

            CellTableBlocco1_1 = RowTableBlocco1_1.AddCell
            CellTableBlocco1_1.Paddings.Vertical = 2
            CellTableBlocco1_1.Paddings.Horizontal = 3
            CellTableBlocco1_1.Width = New Report.RelativeWidth(35.0)
            CellTableBlocco1_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

            TextCellTableBlocco1_1 = CellTableBlocco1_1.AddText
            TextCellTableBlocco1_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco1_1.Style = StyMedio
            ' DataFattura is stored as yyyyMMdd and is shown as dd/MM/yyyy. A value that
            ' Utility.IsDate rejects prints a single space instead, so ParseExact is only reached
            ' for values that passed that check.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                TextCellTableBlocco1_1.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
            Else
                TextCellTableBlocco1_1.AddContent(" ")
            End If

            CellTableBlocco1_1 = RowTableBlocco1_1.AddCell
            CellTableBlocco1_1.Paddings.Vertical = 2
            CellTableBlocco1_1.Paddings.Horizontal = 3
            CellTableBlocco1_1.Width = New Report.RelativeWidth(25.0)
            CellTableBlocco1_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

            TextCellTableBlocco1_1 = CellTableBlocco1_1.AddText
            TextCellTableBlocco1_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco1_1.Style = StyMedio
            TextCellTableBlocco1_1.AddContent(TestataFattura.IntestatarioOriginale)

            ' The reason and currency captions use widths 75 and 25, different from the
            ' three-column rows above; the reason row below must keep the same split so the
            ' columns line up.
            RowTableBlocco1_1 = TableBlocco1.AddRow
            CellTableBlocco1_1 = RowTableBlocco1_1.AddCell
            CellTableBlocco1_1.Paddings.Vertical = 2
            CellTableBlocco1_1.Paddings.Horizontal = 3
            CellTableBlocco1_1.Width = New Report.RelativeWidth(75.0)
            CellTableBlocco1_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco1_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)

            TextCellTableBlocco1_1 = CellTableBlocco1_1.AddText
            TextCellTableBlocco1_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco1_1.Style = StyMini
            If Language.ContainsKey("report_causale") Then
                TextCellTableBlocco1_1.AddContent(Language.Item("report_causale"))
            Else
                TextCellTableBlocco1_1.AddContent("CAUSALE")
            End If

            CellTableBlocco1_1 = RowTableBlocco1_1.AddCell
            CellTableBlocco1_1.Paddings.Vertical = 2
            CellTableBlocco1_1.Paddings.Horizontal = 3
            CellTableBlocco1_1.Width = New Report.RelativeWidth(25.0)
            CellTableBlocco1_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco1_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

            TextCellTableBlocco1_1 = CellTableBlocco1_1.AddText
            TextCellTableBlocco1_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco1_1.Style = StyMini
            If Language.ContainsKey("report_valuta") Then
                TextCellTableBlocco1_1.AddContent(Language.Item("report_valuta"))
            Else
                TextCellTableBlocco1_1.AddContent("VALUTA")
            End If

            RowTableBlocco1_1 = TableBlocco1.AddRow
            CellTableBlocco1_1 = RowTableBlocco1_1.AddCell
            CellTableBlocco1_1.Paddings.Vertical = 2
            CellTableBlocco1_1.Paddings.Horizontal = 3
            CellTableBlocco1_1.Width = New Report.RelativeWidth(75.0)
            CellTableBlocco1_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

            TextCellTableBlocco1_1 = CellTableBlocco1_1.AddText
            TextCellTableBlocco1_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco1_1.Style = StyPiccolo
            ' The reason code is looked up to its description in an_causaliven. A blank code adds
            ' no content at all, which leaves the cell empty.
            If (TestataFattura.Causale & "").Trim <> "" Then
                TextCellTableBlocco1_1.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True) & "")
            End If

            CellTableBlocco1_1 = RowTableBlocco1_1.AddCell
            CellTableBlocco1_1.Paddings.Vertical = 2
            CellTableBlocco1_1.Paddings.Horizontal = 3
            CellTableBlocco1_1.Width = New Report.RelativeWidth(25.0)
            CellTableBlocco1_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

            TextCellTableBlocco1_1 = CellTableBlocco1_1.AddText
            TextCellTableBlocco1_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco1_1.Style = StyPiccolo
            ' The currency is printed exactly as it is stored on the invoice head, with no lookup.
            TextCellTableBlocco1_1.AddContent(TestataFattura.Valuta)

            '###########################################################################################
            'Secondo blocco dati
            Dim CellBlocco2 As Report.Table.ICell
            Dim TableBlocco2 As Report.Table.ITable

            ' The address block is added to the same row as block 1, to its right. Its inner table
            ' is indented by 20 units from block 1.
            CellBlocco2 = RowBlocco1.AddCell()
            CellBlocco2.Width = New Report.RelativeWidth(60)

            TableBlocco2 = CellBlocco2.AddTable
            TableBlocco2.Paddings.Left = 20

            Dim RowTableBlocco2_1 As Report.Table.IRow
            Dim CellTableBlocco2_1 As Report.Table.ICell
            Dim TextCellTableBlocco2_1 As Report.Text.IText

            RowTableBlocco2_1 = TableBlocco2.AddRow
            CellTableBlocco2_1 = RowTableBlocco2_1.AddCell
            CellTableBlocco2_1.Paddings.Vertical = 2
            CellTableBlocco2_1.Paddings.Horizontal = 3
            CellTableBlocco2_1.Width = New Report.RelativeWidth(50.0)
            TextCellTableBlocco2_1 = CellTableBlocco2_1.AddText
            TextCellTableBlocco2_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco2_1.Style = StyMini

            'Aggiunta indirizzi somma indirizzi se diversi
            If TestataFattura.IndirizzoClieFatt <> TestataFattura.IndirizzoClieSped Then

                ' When billing and shipping addresses differ, the left caption names the billing
                ' address and the right caption names the shipping address. When they are equal,
                ' the left column is left empty and the billing address appears in the right
                ' column instead.
                If Language.ContainsKey("htpdoc_indirizzofatturazione") Then
                    TextCellTableBlocco2_1.AddContent(Language.Item("htpdoc_indirizzofatturazione"))
                Else
                    TextCellTableBlocco2_1.AddContent("indirizzo fatturazione")
                End If

            End If

            CellTableBlocco2_1 = RowTableBlocco2_1.AddCell
            CellTableBlocco2_1.Paddings.Vertical = 2
            CellTableBlocco2_1.Paddings.Horizontal = 3
            CellTableBlocco2_1.Width = New Report.RelativeWidth(50.0)
            TextCellTableBlocco2_1 = CellTableBlocco2_1.AddText
            TextCellTableBlocco2_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco2_1.Style = StyMini

            'Aggiunta indirizzi somma indirizzi se diversi
            If TestataFattura.IndirizzoClieFatt <> TestataFattura.IndirizzoClieSped Then

                If Language.ContainsKey("htpdoc_indirizzospedizione") Then
                    TextCellTableBlocco2_1.AddContent(Language.Item("htpdoc_indirizzospedizione"))
                Else
                    TextCellTableBlocco2_1.AddContent("indirizzo spedizione")
                End If

            Else
                If Language.ContainsKey("htpdoc_indirizzofatturazione") Then
                    TextCellTableBlocco2_1.AddContent(Language.Item("htpdoc_indirizzofatturazione"))
                Else
                    TextCellTableBlocco2_1.AddContent("indirizzo fatturazione")
                End If
            End If

            ' Address row: the left cell is filled only when the two addresses differ, matching
            ' the captions added above.
            RowTableBlocco2_1 = TableBlocco2.AddRow
            CellTableBlocco2_1 = RowTableBlocco2_1.AddCell
            CellTableBlocco2_1.Paddings.Vertical = 2
            CellTableBlocco2_1.Paddings.Horizontal = 3
            CellTableBlocco2_1.Width = New Report.RelativeWidth(50.0)
            TextCellTableBlocco2_1 = CellTableBlocco2_1.AddText
            TextCellTableBlocco2_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco2_1.Style = StyPiccolo

            'Aggiunta indirizzi somma indirizzi se diversi
            If TestataFattura.IndirizzoClieFatt <> TestataFattura.IndirizzoClieSped Then
                ' Only reached when the addresses differ, so identical addresses are not printed
                ' twice.
                PDF_Body_Dati_Intestazione_Indirizzi(DBData, CellTableBlocco2_1, Intestatario, TestataFattura.IndirizzoClieFatt, TestataFattura.ContattoRifFatturazione)
            End If

            CellTableBlocco2_1 = RowTableBlocco2_1.AddCell
            CellTableBlocco2_1.Paddings.Vertical = 2
            CellTableBlocco2_1.Paddings.Horizontal = 3
            CellTableBlocco2_1.Width = New Report.RelativeWidth(50.0)
            TextCellTableBlocco2_1 = CellTableBlocco2_1.AddText
            TextCellTableBlocco2_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco2_1.Style = StyPiccolo

            ' The shipping customer is looked up only when RifClieSped holds exactly one
            ' comma-separated value and the addresses differ. For example "C1" qualifies, while
            ' "C1,C2" gives two parts and falls to the else branch, which prints the holder with
            ' the billing address.
            If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso
                TestataFattura.IndirizzoClieFatt <> TestataFattura.IndirizzoClieSped Then

                Dim ClienteSped As PWKernel.FunzioniElementi.AnagraficaElementi
                ClienteSped = FunzioniElementi.PrelevaAnagraficaElementi(DBData,
                                                                        TestataFattura.RifClieSped,
                                                                        PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.TuttiBusiness,
                                                                        False, True, False, False, False)

                ' If the shipping reference does not resolve to a customer with a code, the
                ' holder's name is used with the shipping address and shipping contact.
                If (ClienteSped.Codice & "").Trim = "" Then
                    ClienteSped = Intestatario
                End If

                ' Prints the resolved shipping customer together with the shipping address key and
                ' the shipping contact.
                PDF_Body_Dati_Intestazione_Indirizzi(DBData, CellTableBlocco2_1, ClienteSped, TestataFattura.IndirizzoClieSped, TestataFattura.ContattoRiFSpedizione)

            Else
                ' Covers both equal addresses and a multi-value shipping reference: the holder is
                ' printed with the billing address and the billing contact.
                PDF_Body_Dati_Intestazione_Indirizzi(DBData, CellTableBlocco2_1, Intestatario, TestataFattura.IndirizzoClieFatt, TestataFattura.ContattoRifFatturazione)
            End If

            '###########################################################################################
            'Terzo blocco dati - dati aggiuntivi
            Dim TableBlocco3 As Report.Table.ITable
            ' Block 3 is appended to CellEsterna after TableIntestazione, so it appears below
            ' blocks 1 and 2 and repeats with them as part of the header.
            TableBlocco3 = CellEsterna.AddTable()

            Dim RowTableBlocco3_1 As Report.Table.IRow
            Dim CellTableBlocco3_1 As Report.Table.ICell
            Dim TextCellTableBlocco3_1 As Report.Text.IText

            ' Five captions of width 20 each fill the row; the value row below uses the same five
            ' widths so each value sits under its caption.
            RowTableBlocco3_1 = TableBlocco3.AddRow
            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(20)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyMini

            If Language.ContainsKey("report_partitaiva") Then
                TextCellTableBlocco3_1.AddContent(Language.Item("report_partitaiva"))
            Else
                TextCellTableBlocco3_1.AddContent("PARTITA IVA")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(20)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyMini

            If Language.ContainsKey("report_codicefiscale") Then
                TextCellTableBlocco3_1.AddContent(Language.Item("report_codicefiscale"))
            Else
                TextCellTableBlocco3_1.AddContent("CODICE FISCALE")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(20)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyMini

            If Language.ContainsKey("report_modpag") Then
                TextCellTableBlocco3_1.AddContent(Language.Item("report_modpag"))
            Else
                TextCellTableBlocco3_1.AddContent("MODALITA PAGAMENTO")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(20)
            CellTableBlocco3_1.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyMini

            If Language.ContainsKey("report_modcons") Then
                TextCellTableBlocco3_1.AddContent(Language.Item("report_modcons"))
            Else
                TextCellTableBlocco3_1.AddContent("MODALITA' DI CONSEGNA")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(20)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyMini

            If Language.ContainsKey("report_modsped") Then
                TextCellTableBlocco3_1.AddContent(Language.Item("report_modsped"))
            Else
                TextCellTableBlocco3_1.AddContent("MODALITA' DI SPEDIZIONE")
            End If

            ' Values for VAT number, tax code, payment, delivery and shipping terms. A missing
            ' value prints a single space, so the bordered cell keeps its height.
            RowTableBlocco3_1 = TableBlocco3.AddRow
            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(20)
            CellTableBlocco3_1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyPiccolo
            ' Both tax identifiers come from the customer loaded in PDF_Body_Dati, not from the
            ' invoice head.
            If Intestatario.PartitaIVA <> "" Then
                TextCellTableBlocco3_1.AddContent(Intestatario.PartitaIVA)
            Else
                TextCellTableBlocco3_1.AddContent(" ")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(20)
            CellTableBlocco3_1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyPiccolo
            If Intestatario.CodiceFiscale <> "" Then
                TextCellTableBlocco3_1.AddContent(Intestatario.CodiceFiscale)
            Else
                TextCellTableBlocco3_1.AddContent(" ")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(20)
            CellTableBlocco3_1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyPiccolo
            ' The three terms are stored as codes on the invoice head and are turned into
            ' descriptions through the an_modpag, an_modcons and an_modsped tables; a blank code
            ' skips the lookup.
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                TextCellTableBlocco3_1.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "")
            Else
                TextCellTableBlocco3_1.AddContent(" ")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(20)
            CellTableBlocco3_1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyPiccolo
            If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
                TextCellTableBlocco3_1.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True) & "")
            Else
                TextCellTableBlocco3_1.AddContent(" ")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(20)
            CellTableBlocco3_1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyPiccolo
            If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                TextCellTableBlocco3_1.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True) & "")
            Else
                TextCellTableBlocco3_1.AddContent(" ")
            End If

            ' Caption row of widths 70/10/10/10 for appearance of goods, packages, net weight and
            ' gross weight; the value row below repeats this split.
            RowTableBlocco3_1 = TableBlocco3.AddRow
            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(70)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyMini

            If Language.ContainsKey("report_aspettobeni") Then
                TextCellTableBlocco3_1.AddContent(Language.Item("report_aspettobeni"))
            Else
                TextCellTableBlocco3_1.AddContent("ASPETTO ESTERIORE DEI BENI")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(10)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyMini

            If Language.ContainsKey("report_colli") Then
                TextCellTableBlocco3_1.AddContent(Language.Item("report_colli"))
            Else
                TextCellTableBlocco3_1.AddContent("COLLI")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(10)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyMini

            If Language.ContainsKey("report_pesonetto") Then
                TextCellTableBlocco3_1.AddContent(Language.Item("report_pesonetto"))
            Else
                TextCellTableBlocco3_1.AddContent("PESO NETTO")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(10)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyMini

            If Language.ContainsKey("report_pesolordo") Then
                TextCellTableBlocco3_1.AddContent(Language.Item("report_pesolordo"))
            Else
                TextCellTableBlocco3_1.AddContent("PESO LORDO")
            End If

            RowTableBlocco3_1 = TableBlocco3.AddRow
            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(70)
            CellTableBlocco3_1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyPiccolo
            ' Up to two appearance codes are looked up in an_aspbeni and printed on separate
            ' lines. The line break is added even when both codes are blank, so the cell always
            ' spans two lines.
            If (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim <> "" Then
                TextCellTableBlocco3_1.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True) & "")
            End If
            TextCellTableBlocco3_1.AddContent(Environment.NewLine)
            If (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim <> "" Then
                TextCellTableBlocco3_1.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True) & "")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(10)
            CellTableBlocco3_1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Right
            TextCellTableBlocco3_1.Style = StyMini
            ' Packages and weights print only when greater than zero, with two decimals and "KG"
            ' appended to the weights. Zero or negative values print a space.
            If TestataFattura.Colli > 0 Then
                TextCellTableBlocco3_1.AddContent(TestataFattura.Colli.ToString("N2"))
            Else
                TextCellTableBlocco3_1.AddContent(" ")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(10)
            CellTableBlocco3_1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Right
            TextCellTableBlocco3_1.Style = StyMini
            If TestataFattura.PesoNetto > 0 Then
                TextCellTableBlocco3_1.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
            Else
                TextCellTableBlocco3_1.AddContent(" ")
            End If

            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(10)
            CellTableBlocco3_1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Right
            TextCellTableBlocco3_1.Style = StyMini
            If TestataFattura.PesoLordo > 0 Then
                TextCellTableBlocco3_1.AddContent(TestataFattura.PesoLordo.ToString("N2") & " KG")
            Else
                TextCellTableBlocco3_1.AddContent(" ")
            End If

            ' Full-width caption for the bank, followed by a single value row.
            RowTableBlocco3_1 = TableBlocco3.AddRow
            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(100)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyMini

            If Language.ContainsKey("report_bancaapp") Then
                TextCellTableBlocco3_1.AddContent(Language.Item("report_bancaapp"))
            Else
                TextCellTableBlocco3_1.AddContent("BANCA DI APPOGGIO")
            End If


            ' This value row has a single cell with a relative width of 40.
            RowTableBlocco3_1 = TableBlocco3.AddRow
            CellTableBlocco3_1 = RowTableBlocco3_1.AddCell
            CellTableBlocco3_1.Paddings.Vertical = 2
            CellTableBlocco3_1.Paddings.Horizontal = 3
            CellTableBlocco3_1.Width = New Report.RelativeWidth(40)
            CellTableBlocco3_1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTableBlocco3_1.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            TextCellTableBlocco3_1 = CellTableBlocco3_1.AddText
            TextCellTableBlocco3_1.Alignment.Horizontal = Report.Alignment.Left
            TextCellTableBlocco3_1.Style = StyPiccolo

            ' The bank code on the invoice head is resolved through FunzioniPegasoWeb, which is
            ' built here with the login and does not receive DBData. The text joins description,
            ' IBAN and BIC with double-dash separators.
            If (TestataFattura.BancaAppoggio & "").Trim <> "" Then

                Dim FunzioniPW As New PWKernel.FunzioniPegasoWeb(Login)
                Dim DatiBancaAzienda As PWKernel.FunzioniPegasoWeb.StrutturaBancaAzienda = Nothing
                DatiBancaAzienda = FunzioniPW.RecuperaBancaAzienda(TestataFattura.BancaAppoggio, True)

                TextCellTableBlocco3_1.AddContent(DatiBancaAzienda.Descrizione & "  --  " & "IBAN: " & DatiBancaAzienda.Iban & "  --  " & "BIC-SWIFT: " & DatiBancaAzienda.Bic)

            Else
                TextCellTableBlocco3_1.AddContent(" ")
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Writes a customer's name and one address into the given cell. With a positive address key it
    ''' prints street and number, then locality, province and postal code, then the nation's
    ''' description. Without one it prints the name followed by three blank lines, so the cell
    ''' height stays close to that of a filled address. The Contatto argument is not read here.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione_Indirizzi(ByRef DBData As OdbcConnection,
                                                     ByRef CellInterna As Report.Table.ICell,
                                                     ByRef Cliente As PWKernel.FunzioniElementi.AnagraficaElementi,
                                                     ByVal Indirizzo As Integer,
                                                     ByVal Contatto As Integer)

        Try

            'Creazione stili di testo
            Dim StyPiccoloBold As New Report.Text.Style(New Graphics.Font("Arial", 8.0!, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyPiccolo As New Report.Text.Style(New Graphics.Font("Arial", 8.0!), Graphics.Brushes.Black)

            Dim Txt As Report.Text.IText = Nothing

            ' Address keys of zero or below mean no address was set and go to the blank-lines
            ' branch.
            If Indirizzo > 0 Then

                'Recupero dati indirizzo
                Dim IndirizzoCliente As PWKernel.FunzioniElementi.AnagraficaIndirizzo
                ' The address is read through the shared connection; its fields are concatenated
                ' as they are, so blank parts leave extra spaces or a lone comma.
                IndirizzoCliente = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, Indirizzo)

                'Ragione sociale
                Txt = CellInterna.AddText

                Txt.Alignment.Horizontal = Report.Alignment.Left
                Txt.Style = StyPiccoloBold
                Txt.AddContent(Cliente.RagioneSociale)

                'Indirizzo legale
                Txt = CellInterna.AddText
                Txt.Alignment.Horizontal = Report.Alignment.Left
                Txt.Style = StyPiccolo
                Txt.AddContent(IndirizzoCliente.Via & ", " & IndirizzoCliente.Civico)
                Txt.AddContent(Environment.NewLine & IndirizzoCliente.Localita & " " & IndirizzoCliente.Provincia & " " & IndirizzoCliente.CAP)

                ' Nation 0 prints an empty third line. Unlike the other GetCodeValue calls in this
                ' class, the last argument here is False.
                If IndirizzoCliente.Nazione > 0 Then
                    Txt.AddContent(Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoCliente.Nazione, "CODICE", "DESCRIZIONE", False) & "")
                Else
                    Txt.AddContent(Environment.NewLine & " ")
                End If
            Else

                'Ragione sociale
                Txt = CellInterna.AddText
                Txt.Alignment.Horizontal = Report.Alignment.Left
                Txt.Style = StyPiccoloBold
                Txt.AddContent(Cliente.RagioneSociale)

                'Indirizzo legale
                Txt = CellInterna.AddText
                Txt.Alignment.Horizontal = Report.Alignment.Left
                Txt.Style = StyPiccolo
                ' Three single-space lines stand in for the three address lines printed by the
                ' other branch.
                Txt.AddContent(" ")
                Txt.AddContent(Environment.NewLine & " ")
                Txt.AddContent(Environment.NewLine & " ")
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Adds a second row to the inner data table with the rows table inside it. Order matters: the
    ''' column header is set up first, then note, reference and line rows are appended, then the
    ''' page-break divider, and last a closing row. Every row in this table uses seven columns of
    ''' relative widths 50, 5, 10, 10, 10, 10 and 5, which must stay aligned with the header.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As OdbcConnection,
                                 ByVal TablePrincipale As Report.Table.ITable,
                                 ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita,
                                 ByRef ListaImponibili As Hashtable,
                                 ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi,
                                 ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)

        Try

            'Creazione row principale pagina
            Dim RowDati As Report.Table.IRow = TablePrincipale.AddRow()
            Dim CellDati As Report.Table.ICell = RowDati.AddCell()

            '-------------------------------------------------------------------------------

            'Creazione tabella interna
            Dim TableInterna As Report.Table.ITable = CellDati.AddTable

            '-------------------------------------------------------------------------------
            'Impostazione margini righe documento
            TableInterna.Spacings.Vertical = 3
            ' The top border together with the vertical spacing of 3 separates the rows table from
            ' the heading above it.
            TableInterna.Borders.Top = New Report.Border(Graphics.Pens.LightGray)

            '################################################################################################

            'Header tabella dati
            PDF_Body_Dati_RigheDoc_Header(TableInterna)

            '################################################################################################

            'Creazione tabella row documento
            PDF_Body_DatiDoc_RigheDoc_Dati(DBData,
                                           TableInterna,
                                           TestataFattura,
                                           ListaImponibili,
                                           Intestatario,
                                           ObjCausale)

            ' Configures the table's divider after all rows have been added; it does not add a
            ' data row.
            PDF_Body_Divider(TableInterna, TestataFattura)

            '################################################################################################

            'Creazione row footer pagina
            Dim RowFooterPage As Report.Table.IRow = TableInterna.AddRow()

            Dim CellF1 As Report.Table.ICell

            ' Closing row with the same seven widths, drawing left, right and bottom borders so
            ' the column grid is closed at the end of the rows.
            CellF1 = RowFooterPage.AddCell
            CellF1.Width = New Report.RelativeWidth(50)
            CellF1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            ' The first cell holds a group with a stretcher whose Clearance is 55; the other six
            ' cells carry only borders, so all seven columns of this last row are drawn with the
            ' same height.
            Dim GruppoF1 As Report.IGroup = CellF1.AddGroup
            Dim StretchF1 As Report.IStretcher = GruppoF1.AddStretcher
            StretchF1.Clearance = 55

            CellF1 = RowFooterPage.AddCell
            CellF1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Width = New Report.RelativeWidth(5)

            CellF1 = RowFooterPage.AddCell
            CellF1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Width = New Report.RelativeWidth(10)

            CellF1 = RowFooterPage.AddCell
            CellF1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Width = New Report.RelativeWidth(10)

            CellF1 = RowFooterPage.AddCell
            CellF1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Width = New Report.RelativeWidth(10)

            CellF1 = RowFooterPage.AddCell
            CellF1.Width = New Report.RelativeWidth(10)
            CellF1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

            CellF1 = RowFooterPage.AddCell
            CellF1.Width = New Report.RelativeWidth(5)
            CellF1.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellF1.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

            '################################################################################################

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the repeating column header of the rows table: seven yellow cells with bold captions
    ''' in the 50/5/10/10/10/10/5 widths used by every data row. The unit column caption "um" is
    ''' hardcoded, while the other captions come from the dictionary.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Report.Table.ITable)

        Try

            'Creazione stili di testo
            Dim StyPiccoloBold As New Report.Text.Style(New Graphics.Font("Arial", 8.0!, Graphics.FontStyle.Bold), Graphics.Brushes.Black)

            ' The caption background colour is given as RGB bytes and is shared by all seven
            ' header cells.
            Dim ColoreTitolo As New Graphics.SolidColorBrush(New Graphics.Color(CByte(252), CByte(204), CByte(52)))

            '##############################################################################################
            'Creazione header tabella
            Dim HeaderPag As Report.Table.IHeader
            ' Using the table header means the column captions are printed again on every page the
            ' rows table continues onto; Repeat is set again at the end of the method.
            HeaderPag = TablePrincipale.Header
            HeaderPag.Repeat = True

            Dim CellInterna As Report.Table.ICell
            CellInterna = HeaderPag.AddCell()

            '-----------------------------------------------------------------------------------------------------

            'Row header tabella interna
            Dim TableInterna As Report.Table.ITable
            ' A single header cell holds a nested one-row table, so the captions live inside that
            ' nested table rather than directly in the header's cells.
            TableInterna = CellInterna.AddTable
            TableInterna.Spacings.All = 0

            Dim RowTableInterna As Report.Table.IRow
            Dim CellTabellaInterna As Report.Table.ICell
            Dim TextRigaDoc As Report.Text.IText

            RowTableInterna = TableInterna.AddRow

            ' The first caption cell has borders on the left, right and bottom; the others only on
            ' the right and bottom, so each vertical line is drawn once.
            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Background.Brush = ColoreTitolo
            CellTabellaInterna.Width = New Report.RelativeWidth(50)
            CellTabellaInterna.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Paddings.Vertical = 3
            CellTabellaInterna.Paddings.Horizontal = 3
            CellTabellaInterna.Alignment.Vertical = Report.Alignment.Middle
            TextRigaDoc = CellTabellaInterna.AddText
            TextRigaDoc.Alignment.Horizontal = Report.Alignment.Left
            TextRigaDoc.Style = StyPiccoloBold
            If Language.ContainsKey("htpdoc_articolo") Then
                TextRigaDoc.AddContent(Language.Item("htpdoc_articolo"))
            Else
                TextRigaDoc.AddContent("articolo")
            End If

            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Background.Brush = ColoreTitolo
            CellTabellaInterna.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Width = New Report.RelativeWidth(5)
            CellTabellaInterna.Paddings.Vertical = 3
            CellTabellaInterna.Paddings.Horizontal = 3
            CellTabellaInterna.Alignment.Vertical = Report.Alignment.Middle
            TextRigaDoc = CellTabellaInterna.AddText
            TextRigaDoc.Alignment.Horizontal = Report.Alignment.Center
            TextRigaDoc.Style = StyPiccoloBold
            TextRigaDoc.AddContent("um")

            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Background.Brush = ColoreTitolo
            CellTabellaInterna.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Width = New Report.RelativeWidth(10)
            CellTabellaInterna.Paddings.Vertical = 3
            CellTabellaInterna.Paddings.Horizontal = 3
            CellTabellaInterna.Alignment.Vertical = Report.Alignment.Middle
            TextRigaDoc = CellTabellaInterna.AddText
            TextRigaDoc.Alignment.Horizontal = Report.Alignment.Center
            TextRigaDoc.Style = StyPiccoloBold
            If Language.ContainsKey("htpdoc_quantita") Then
                TextRigaDoc.AddContent(Language.Item("htpdoc_quantita"))
            Else
                TextRigaDoc.AddContent("quantità")
            End If

            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Background.Brush = ColoreTitolo
            CellTabellaInterna.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Width = New Report.RelativeWidth(10)
            CellTabellaInterna.Paddings.Vertical = 3
            CellTabellaInterna.Paddings.Horizontal = 3
            CellTabellaInterna.Alignment.Vertical = Report.Alignment.Middle
            TextRigaDoc = CellTabellaInterna.AddText
            TextRigaDoc.Alignment.Horizontal = Report.Alignment.Center
            TextRigaDoc.Style = StyPiccoloBold
            If Language.ContainsKey("htpdoc_prezzo") Then
                TextRigaDoc.AddContent(Language.Item("htpdoc_prezzo"))
            Else
                TextRigaDoc.AddContent("prezzo")
            End If

            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Background.Brush = ColoreTitolo
            CellTabellaInterna.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Width = New Report.RelativeWidth(10)
            CellTabellaInterna.Paddings.Vertical = 3
            CellTabellaInterna.Paddings.Horizontal = 3
            CellTabellaInterna.Alignment.Vertical = Report.Alignment.Middle
            TextRigaDoc = CellTabellaInterna.AddText
            TextRigaDoc.Alignment.Horizontal = Report.Alignment.Center
            TextRigaDoc.Style = StyPiccoloBold
            If Language.ContainsKey("htpdoc_sconti") Then
                TextRigaDoc.AddContent(Language.Item("htpdoc_sconti"))
            Else
                TextRigaDoc.AddContent("sconti")
            End If

            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Background.Brush = ColoreTitolo
            CellTabellaInterna.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Width = New Report.RelativeWidth(10)
            CellTabellaInterna.Paddings.Vertical = 3
            CellTabellaInterna.Paddings.Horizontal = 3
            CellTabellaInterna.Alignment.Vertical = Report.Alignment.Middle
            TextRigaDoc = CellTabellaInterna.AddText
            TextRigaDoc.Alignment.Horizontal = Report.Alignment.Center
            TextRigaDoc.Style = StyPiccoloBold
            If Language.ContainsKey("dallevan_importo") Then
                TextRigaDoc.AddContent(Language.Item("dallevan_importo"))
            Else
                TextRigaDoc.AddContent("importo")
            End If

            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Background.Brush = ColoreTitolo
            CellTabellaInterna.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellTabellaInterna.Width = New Report.RelativeWidth(5)
            CellTabellaInterna.Paddings.Vertical = 3
            CellTabellaInterna.Paddings.Horizontal = 3
            CellTabellaInterna.Alignment.Vertical = Report.Alignment.Middle
            TextRigaDoc = CellTabellaInterna.AddText
            TextRigaDoc.Alignment.Horizontal = Report.Alignment.Center
            TextRigaDoc.Style = StyPiccoloBold
            If Language.ContainsKey("htpdoc_iva") Then
                TextRigaDoc.AddContent(Language.Item("htpdoc_iva"))
            Else
                TextRigaDoc.AddContent("iva")
            End If

            HeaderPag.Repeat = True

            '################################################################################################

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Adds a bold row "DDT label: number Del date" when the invoice rows move to a new transport
    ''' document. The document head is loaded by key and must exist; if it does not, the exception
    ''' is logged here and the row is skipped, while the caller goes on with its lines.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As OdbcConnection,
                                                              ByRef Table As Report.Table.ITable,
                                                              ByVal ChiaveDDT As Integer)

        Try

            'Recupero testata DDT
            Dim ObjFunzioniDDT As New PWKernel.FunzioniDDTVendita(Login)
            Dim TestataDDT As New PWKernel.FunzioniDDTVendita.TestataDDTVendita
            ' A new FunzioniDDTVendita is built for each call, reading through the shared
            ' connection.
            TestataDDT = ObjFunzioniDDT.RecuperaTestataDDTVendita(DBData, ChiaveDDT)

            If TestataDDT.Chiave <= 0 Then

                Throw New Exception("er_RecuperaTestataDDTVendita")

            End If

            '########################################################

            Dim StyPiccoloBold As New Report.Text.Style(New Graphics.Font("Arial", 8.0!, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            StyPiccoloBold.Font.Bold = True

            'Creazione row principale pagina
            Dim RowDati As Report.Table.IRow = Table.AddRow()
            Dim CellDati As Report.Table.ICell

            'Riferimenti
            CellDati = RowDati.AddCell
            ' Only the wide first column carries text. The six remaining cells hold empty content
            ' and right borders so the seven-column grid continues through this row.
            CellDati.Width = New Report.RelativeWidth(50)
            CellDati.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Paddings.Top = 8
            CellDati.Paddings.Bottom = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            Dim TextRiferimenti As Report.Text.IText = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Left
            TextRiferimenti.Style = StyPiccoloBold

            'Componi riferimenti
            Dim ValoreRiferimento As String = ""

            If Language.ContainsKey("htpdoc_riferimentiddt") Then
                ValoreRiferimento = Language.Item("htpdoc_riferimentiddt")
            Else
                ValoreRiferimento = "Nostra DDT"
            End If

            ' Composition example: with number "45" and the default labels the text becomes
            ' "Nostra DDT:  45 Del " followed by the date. The doubled space after the colon comes
            ' from the two separate spaces.
            ValoreRiferimento &= ": " & " " & TestataDDT.NumeroDDT & " "

            If Language.ContainsKey("htpdoc_del") Then
                ValoreRiferimento &= Language.Item("htpdoc_del")
            Else
                ValoreRiferimento &= "Del"
            End If
            ' DataDDT must be in yyyyMMdd form. Unlike the invoice date, it is not checked with
            ' IsDate first, so a malformed value throws and the row is lost through the catch.
            ValoreRiferimento = ValoreRiferimento & " " & Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

            TextRiferimenti.AddContent(ValoreRiferimento)

            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Width = New Report.RelativeWidth(5)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Center
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent(" ")

            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Width = New Report.RelativeWidth(10)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Center
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent("")

            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Width = New Report.RelativeWidth(10)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Center
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent("")

            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Width = New Report.RelativeWidth(10)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Center
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent("")

            CellDati = RowDati.AddCell
            CellDati.Width = New Report.RelativeWidth(10)
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Center
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent("")

            CellDati = RowDati.AddCell
            CellDati.Width = New Report.RelativeWidth(5)
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Center
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent("")

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Adds an italic reference row for an invoice line: a label, the line's reference text and,
    ''' when valid, its date. It is called only when the reference text or date changes from the
    ''' previous line, so a run of lines sharing one reference shows it once.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Report.Table.ITable,
                                                           ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)

        Try

            Dim StyPiccoloBold As New Report.Text.Style(New Graphics.Font("Arial", 8.0!, Graphics.FontStyle.Italic), Graphics.Brushes.Black)

            'Creazione row principale pagina
            Dim RowDati As Report.Table.IRow = Table.AddRow()
            Dim CellDati As Report.Table.ICell

            'Riferimenti
            CellDati = RowDati.AddCell
            CellDati.Width = New Report.RelativeWidth(50)
            CellDati.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Paddings.Top = 8
            CellDati.Paddings.Bottom = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            Dim TextRiferimenti As Report.Text.IText = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Left
            TextRiferimenti.Style = StyPiccoloBold

            'Componi riferimenti
            Dim ValoreRiferimento As String = ""

            If Language.ContainsKey("htpdoc_riferimenti") Then
                ValoreRiferimento = Language.Item("htpdoc_riferimenti")
            Else
                ValoreRiferimento = "Riferimenti"
            End If
            ' The label and colon are written even when the reference is blank, so a change that
            ' affects only the date still produces a row showing just the label.
            ValoreRiferimento &= ": "

            ' Trimming after appending an empty string treats Nothing, empty and whitespace-only
            ' values alike: none of them adds text or a date.
            If (RigaFattura.Riferimenti & "").Trim <> "" Then
                ValoreRiferimento &= RigaFattura.Riferimenti
                ValoreRiferimento &= " "
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                    ' Example: reference "ORD12" with a valid date gives "Riferimenti: ORD12  del
                    ' " followed by dd/MM/yyyy. The double space comes from the space added before
                    ' " del ". An invalid date leaves "Riferimenti: ORD12 ".
                    ValoreRiferimento = ValoreRiferimento & " del " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            End If

            TextRiferimenti.AddContent(ValoreRiferimento)

            ' The six remaining cells carry empty content and right borders only, keeping the
            ' seven-column grid intact.
            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Width = New Report.RelativeWidth(5)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Center
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent(" ")

            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Width = New Report.RelativeWidth(10)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Right
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent("")

            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Width = New Report.RelativeWidth(10)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Right
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent("")

            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Width = New Report.RelativeWidth(10)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Right
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent("")

            CellDati = RowDati.AddCell
            CellDati.Width = New Report.RelativeWidth(10)
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Right
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent("")

            CellDati = RowDati.AddCell
            CellDati.Width = New Report.RelativeWidth(5)
            CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Report.Alignment.Middle
            TextRiferimenti = CellDati.AddText
            TextRiferimenti.Alignment.Horizontal = Report.Alignment.Right
            TextRiferimenti.Style = StyPiccoloBold
            TextRiferimenti.AddContent("")

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Fills the rows table in this order: head notes marked TESTATA, then for each invoice line
    ''' the transport-document and reference rows when they change, the line itself and its
    ''' printable notes. After the lines come notes marked FONDO, and then one row per down payment
    ''' found in dt_fatven_acco. An exception at any point stops the rest of this sequence, while
    ''' the rows already added stay.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection,
                                               ByRef Table As Report.Table.ITable,
                                               ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita,
                                               ByRef ElencoImponibili As Hashtable,
                                               ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi,
                                               ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)

        Try

            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)

            'Creazione stili di testo
            Dim StyPiccolo As New Report.Text.Style(New Graphics.Font("Arial", 8.0!), Graphics.Brushes.Black)
            Dim StyMedio As New Report.Text.Style(New Graphics.Font("Arial", 10.0!), Graphics.Brushes.Black)

            '###################################################################################################
            'Note di testata solo fattura
            Dim NoteTestata As ArrayList
            ' Notes are read once with SoloPresentiDB and reused by both the head loop and the
            ' bottom loop; the POSIZIONE field decides which loop prints each note.
            NoteTestata = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData,
                                                                      TestataFattura.Chiave,
                                                                      PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloPresentiDB,
                                                                      PWKernel.FunzioniCommenti.NoteDaRecuperare.Fattura)

            'Stampa note in testata
            For Each Nota As PWKernel.FunzioniCommenti.Nota In NoteTestata

                ' A note prints at the head only when POSIZIONE is exactly "TESTATA" after
                ' trimming, case-sensitive, and FATTURA reads "true" in any letter case. For
                ' example "True " qualifies, while "yes" or an empty value does not.
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso
                    (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then

                    'Creazione row principale pagina
                    Dim RowDati As Report.Table.IRow = Table.AddRow()
                    Dim CellDati As Report.Table.ICell

                    'Nota testata
                    CellDati = RowDati.AddCell
                    ' The note text sits in the wide first column; the six empty bordered cells
                    ' keep the column lines continuous.
                    CellDati.Width = New Report.RelativeWidth(50)
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Paddings.Horizontal = 3
                    CellDati.Alignment.Vertical = Report.Alignment.Middle
                    Dim TextArticoli As Report.Text.IText = CellDati.AddText
                    TextArticoli.Alignment.Horizontal = Report.Alignment.Left
                    TextArticoli.Style = StyPiccolo
                    TextArticoli.AddContent(Nota.Nota)

                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(5)

                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(10)

                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(10)

                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(10)

                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New Report.RelativeWidth(10)
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New Report.RelativeWidth(5)
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

                End If

            Next

            '###################################################################################################

            Dim ChiaveDDT As String = ""
            ' Trackers for change detection. ChiaveDDT starts as an empty string, so the first
            ' line always counts as a document change, whereas the reference trackers start at ""
            ' and 0, so a first line with no reference adds no reference row.
            Dim NumeroRiferimento As String = ""
            Dim DataRiferimento As Integer = 0

            'Recupero righe fattura
            Dim ListaRighe As ArrayList
            ' Lines are processed in the order the kernel returns them; reference rows are emitted
            ' on changes between consecutive lines, so that order decides how the rows are
            ' grouped.
            ListaRighe = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloPresentiDB)
            For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe

                'Controlla se cambia il documento
                If ChiaveDDT <> Riga.ChiaveDDT.ToString Then

                    ' The key is compared as text. For example, lines with keys 7, 7, 0, 7 print a
                    ' transport-document row for the first 7, nothing for 0 since only positive
                    ' keys print, and a second row for the last 7 because the key changed back.
                    ChiaveDDT = Riga.ChiaveDDT.ToString

                    If Integer.Parse(ChiaveDDT) > 0 Then
                        'Aggiunta riferimenti
                        PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(DBData, Table, CInt(ChiaveDDT))
                    End If

                End If

                ' A change in either the reference text or its date triggers a row. The trackers
                ' are updated on every line, so the comparison is always against the line just
                ' before.
                If Riga.Riferimenti <> NumeroRiferimento OrElse Riga.DataRiferimenti <> DataRiferimento Then

                    'Aggiunta riferimenti
                    PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(Table, Riga)

                End If

                ' These trackers move on whether or not a row was printed.
                NumeroRiferimento = Riga.Riferimenti
                DataRiferimento = Riga.DataRiferimenti

                'Creazione row principale pagina
                Dim RowDati As Report.Table.IRow = Table.AddRow()
                Dim CellDati As Report.Table.ICell

                'Descrizione articolo
                CellDati = RowDati.AddCell
                CellDati.Width = New Report.RelativeWidth(50)
                CellDati.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Top = 5
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Report.Alignment.Middle
                Dim TextArticoli As Report.Text.IText = CellDati.AddText
                TextArticoli.Alignment.Horizontal = Report.Alignment.Left
                TextArticoli.Style = StyMedio

                ' Product kinds show "code - description"; comment, forfait and extra kinds show
                ' only the description. Any other kind leaves the description cell empty.
                Select Case Riga.TipoRiga

                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoServizioOro

                        TextArticoli.AddContent(Riga.Prodotto & " - " & Riga.DescrizioneProdotto)

                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Forfait, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Extra

                        TextArticoli.AddContent(Riga.DescrizioneProdotto)

                End Select

                'UM
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Width = New Report.RelativeWidth(5)
                CellDati.Paddings.Top = 5
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Report.Alignment.Middle
                ' The unit of measure is added only for the two product kinds; other kinds leave
                ' the cell without any text.
                If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse
                        Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoServizioOro Then

                    TextArticoli = CellDati.AddText
                    TextArticoli.Alignment.Horizontal = Report.Alignment.Center
                    TextArticoli.Style = StyMedio
                    TextArticoli.AddContent(Riga.UnitaMisura)

                End If

                'Quantita
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Width = New Report.RelativeWidth(10)
                CellDati.Paddings.Top = 5
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Report.Alignment.Middle
                ' Comment lines get no quantity text at all. In the price, discount, amount and
                ' VAT cells a text object is still created, but the value is left empty.
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then

                    TextArticoli = CellDati.AddText
                    TextArticoli.Alignment.Horizontal = Report.Alignment.Right
                    TextArticoli.Style = StyMedio
                    TextArticoli.AddContent(Riga.Quantita.ToString("N2"))

                End If

                'Prezzo
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Width = New Report.RelativeWidth(10)
                CellDati.Paddings.Top = 5
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Report.Alignment.Middle
                TextArticoli = CellDati.AddText
                TextArticoli.Alignment.Horizontal = Report.Alignment.Right
                TextArticoli.Style = StyMedio
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    TextArticoli.AddContent(Riga.Prezzo.ToString("N2"))
                End If

                'Sconto
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Width = New Report.RelativeWidth(10)
                CellDati.Paddings.Top = 5
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Report.Alignment.Middle
                TextArticoli = CellDati.AddText
                TextArticoli.Alignment.Horizontal = Report.Alignment.Right
                TextArticoli.Style = StyMedio
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then

                    ' Non-zero discounts are joined with commas using "N" formatting. For example
                    ' 10, 0 and 5 give "10.00%,5.00%" under a culture with a dot separator, and
                    ' all three at zero give an empty cell.
                    Dim Sconto As String = ""
                    If Riga.Sconto1 <> 0 Then Sconto &= Riga.Sconto1.ToString("N") & "%"
                    If Riga.Sconto2 <> 0 Then Sconto &= If(Sconto = "", "", ",") & Riga.Sconto2.ToString("N") & "%"
                    If Riga.Sconto3 <> 0 Then Sconto &= If(Sconto = "", "", ",") & Riga.Sconto3.ToString("N") & "%"

                    TextArticoli.AddContent(Sconto)

                End If

                'Importo
                CellDati = RowDati.AddCell
                CellDati.Width = New Report.RelativeWidth(10)
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Top = 5
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Report.Alignment.Middle
                TextArticoli = CellDati.AddText
                TextArticoli.Alignment.Horizontal = Report.Alignment.Right
                TextArticoli.Style = StyMedio
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    ' When the sale reason has InvertiImportoImposta set, every non-comment line
                    ' shows zero as its amount; otherwise VaTot is rounded to two decimals.
                    If ObjCausale.InvertiImportoImposta Then
                        TextArticoli.AddContent(Math.Round(0D, 2).ToString("N"))
                    Else
                        TextArticoli.AddContent(Math.Round(Riga.VaTot, 2).ToString("N"))
                    End If
                End If

                'Imposta
                CellDati = RowDati.AddCell
                CellDati.Width = New Report.RelativeWidth(5)
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Top = 5
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Report.Alignment.Middle
                TextArticoli = CellDati.AddText
                TextArticoli.Alignment.Horizontal = Report.Alignment.Center
                TextArticoli.Style = StyMedio
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    ' The VAT column shows the line's VAT code, not an amount. Right after this
                    ' row, the line's own printable notes are appended beneath it.
                    TextArticoli.AddContent(Riga.CodiceIva)
                End If

                '###################################################################################################
                'Creazione riga dettagliata

                PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, Riga)

                '###################################################################################################

            Next

            'Recupera note in fondo
            Dim PrimoFondo As Boolean = True
            ' Second pass over the same note list. Only notes whose POSIZIONE is "FONDO" and whose
            ' FATTURA flag reads "true" print after the last invoice line.
            For Each Nota As PWKernel.FunzioniCommenti.Nota In NoteTestata

                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" Then

                    If (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then

                        'Creazione row principale pagina
                        Dim RowDati As Report.Table.IRow = Table.AddRow()
                        ' KeepSolid keeps each bottom note row from being split across two pages.
                        RowDati.KeepSolid = True
                        Dim CellDati As Report.Table.ICell

                        'Nota fondo
                        CellDati = RowDati.AddCell
                        CellDati.Width = New Report.RelativeWidth(50)
                        CellDati.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

                        ' Only the first bottom note gets 50 units of top padding, separating the
                        ' notes from the invoice lines; later notes use the normal vertical
                        ' padding of 3.
                        If PrimoFondo = True Then
                            CellDati.Paddings.Top = 50
                            CellDati.Paddings.Bottom = 3
                            PrimoFondo = False
                        Else
                            CellDati.Paddings.Vertical = 3
                        End If
                        CellDati.Paddings.Horizontal = 3
                        CellDati.Alignment.Vertical = Report.Alignment.Middle
                        Dim TextArticoli As Report.Text.IText = CellDati.AddText
                        TextArticoli.Alignment.Horizontal = Report.Alignment.Left
                        TextArticoli.Style = StyPiccolo
                        TextArticoli.AddContent(Nota.Nota)

                        CellDati = RowDati.AddCell
                        CellDati.Paddings.Vertical = 3
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Width = New Report.RelativeWidth(5)

                        CellDati = RowDati.AddCell
                        CellDati.Paddings.Vertical = 3
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Width = New Report.RelativeWidth(10)

                        CellDati = RowDati.AddCell
                        CellDati.Paddings.Vertical = 3
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Width = New Report.RelativeWidth(10)

                        CellDati = RowDati.AddCell
                        CellDati.Paddings.Vertical = 3
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Width = New Report.RelativeWidth(10)

                        CellDati = RowDati.AddCell
                        CellDati.Paddings.Vertical = 3
                        CellDati.Width = New Report.RelativeWidth(10)
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

                        CellDati = RowDati.AddCell
                        CellDati.Paddings.Vertical = 3
                        CellDati.Width = New Report.RelativeWidth(5)
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

                    End If

                End If

            Next

            '###############################################################################################
            'Scadenze
            Dim sqlScadenze As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"

            ' The positional "?" parameter is bound by order, so the name given to AddWithValue is
            ' not used to match it. Every down-payment row for the invoice key is read.
            Dim sqlComm0 As New OdbcCommand(sqlScadenze, DBData)
            sqlComm0.Parameters.AddWithValue("CHIAVEFATTURA", TestataFattura.Chiave)
            Dim sqlDa0 As OdbcDataAdapter = New OdbcDataAdapter(sqlComm0)
            Dim sqlTab0 As DataTable = New DataTable()

            sqlDa0.Fill(sqlTab0)

            For Each sqlRow0 As Object In sqlTab0.Rows

                'Creazione row principale pagina
                Dim RowDati As Report.Table.IRow = Table.AddRow()
                Dim CellDati As Report.Table.ICell

                'Nota acconto
                CellDati = RowDati.AddCell
                CellDati.Width = New Report.RelativeWidth(50)
                CellDati.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)

                CellDati.Paddings.Vertical = 3

                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Report.Alignment.Middle
                Dim TextArticoli As Report.Text.IText = CellDati.AddText
                TextArticoli.Alignment.Horizontal = Report.Alignment.Left
                TextArticoli.Style = StyPiccolo
                ' Each row prints "Già pagato con acconto in data" followed by DATA reformatted
                ' from yyyyMMdd to dd/MM/yyyy and VALORE parsed with the current culture. A value
                ' in another form throws and stops the rest of these rows.
                TextArticoli.AddContent("Già pagato con acconto in data " & Date.ParseExact(sqlRow0("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(sqlRow0("VALORE")).ToString("N"))

                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Width = New Report.RelativeWidth(5)

                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Width = New Report.RelativeWidth(10)

                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Width = New Report.RelativeWidth(10)

                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Width = New Report.RelativeWidth(10)

                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New Report.RelativeWidth(10)

                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New Report.RelativeWidth(5)

            Next

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Appends a row for each note attached to an invoice line that is flagged RIPORTASUFATTURA
    ''' "true", skipping notes whose TIPONOTA is the customs-tariff type. Note text is added as rich
    ''' content in 8-point italic and indented by 8 units from the column border.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Report.Table.ITable,
                                                               ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)

        Try

            Dim StyMedio As New Report.Text.Style(New Graphics.Font("Arial", 8.0!, Graphics.FontStyle.Italic), Graphics.Brushes.Black)

            'Note della riga
            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote

                ' The flag check trims and lowercases, so "TRUE" and " true " both pass; a missing
                ' value becomes "" and fails.
                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" Then

                    ' Prefixing "0" turns an empty TIPONOTA into "0" before the numeric comparison
                    ' with the enum value; a value such as "5" becomes "05", which still compares
                    ' equal to 5.
                    If ("0" & Nota.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.bano_nota_tariffa_doganale Then

                        'Creazione row principale pagina
                        Dim RowDati As Report.Table.IRow = Table.AddRow()
                        Dim CellDati As Report.Table.ICell

                        'Nota riga
                        CellDati = RowDati.AddCell
                        CellDati.Width = New Report.RelativeWidth(50)
                        CellDati.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Paddings.Right = 3
                        CellDati.Paddings.Left = 8
                        CellDati.Paddings.Top = 5
                        CellDati.Alignment.Vertical = Report.Alignment.Middle
                        Dim TextArticoli As Report.Text.IText = CellDati.AddText
                        TextArticoli.Alignment.Horizontal = Report.Alignment.Left
                        TextArticoli.Style = StyMedio
                        ' AddRichContent interprets the note as rich text rather than plain text,
                        ' so formatting inside the note is applied rather than printed literally.
                        TextArticoli.AddRichContent(Nota.Nota)

                        CellDati = RowDati.AddCell
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Width = New Report.RelativeWidth(5)

                        CellDati = RowDati.AddCell
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Width = New Report.RelativeWidth(10)

                        CellDati = RowDati.AddCell
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Width = New Report.RelativeWidth(10)

                        CellDati = RowDati.AddCell
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Width = New Report.RelativeWidth(10)

                        CellDati = RowDati.AddCell
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Width = New Report.RelativeWidth(10)

                        CellDati = RowDati.AddCell
                        CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                        CellDati.Width = New Report.RelativeWidth(5)

                    End If

                End If

            Next

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Adds a customs-tariff row for a physical product line when the holder's nation is not 82.
    ''' The tariff on the product reference is preferred when that reference exists and has one;
    ''' otherwise the product's own tariff is used. Nation 0 passes the nation test, and
    ''' product-service lines are excluded because only the Prodotto kind is accepted.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_TariffaDogonale(ByRef Table As Report.Table.ITable,
                                                                ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura,
                                                                ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi,
                                                                ByVal Prodotto As PWKernel.FunzioniProdotti.Prodotto,
                                                                ByVal Referenza As PWKernel.FunzioniProdotti.ReferenzaProdotto)

        Try

            'Inserimento tariffa doganale su prodotto solo se non cliente interno
            If Intestatario.Nazione <> 82 AndAlso
            RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then 'Aggiunta tariffa doganale solo a prodotti fisici e non ai servizi

                Dim StyPiccolo As New Report.Text.Style(New Graphics.Font("Arial", 8.0!), Graphics.Brushes.Black)

                'Inserimento tariffa doganale su prodotto
                If Referenza.Chiave > 0 AndAlso
                (Referenza.TariffaDoganale & "").Trim <> "" Then

                    ' Reference tariff row, with the text indented 10 units and prefixed "customs
                    ' tariff: ". The six empty bordered cells keep the seven-column grid.
                    Dim RowDati As Report.Table.IRow = Table.AddRow
                    Dim CellDati As Report.Table.ICell = RowDati.AddCell
                    CellDati.Width = New Report.RelativeWidth(50)
                    CellDati.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Paddings.Right = 3
                    CellDati.Paddings.Left = 10
                    CellDati.Alignment.Vertical = Report.Alignment.Middle
                    Dim TextArticoli As Report.Text.IText = CellDati.AddText
                    TextArticoli.Alignment.Horizontal = Report.Alignment.Left
                    TextArticoli.Style = StyPiccolo
                    TextArticoli.AddContent("customs tariff: " & Referenza.TariffaDoganale)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(5)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(10)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(10)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(10)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(10)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(5)

                ElseIf (Prodotto.TariffaDoganale & "").Trim <> "" Then  'Inserimento tariffa doganale su prodotto

                    ' Fallback row using the product's tariff; its prefix has no colon.
                    Dim RowDati As Report.Table.IRow = Table.AddRow
                    Dim CellDati As Report.Table.ICell = RowDati.AddCell
                    CellDati.Width = New Report.RelativeWidth(50)
                    CellDati.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Paddings.Right = 3
                    CellDati.Paddings.Left = 10
                    CellDati.Alignment.Vertical = Report.Alignment.Middle
                    Dim TextArticoli As Report.Text.IText = CellDati.AddText
                    TextArticoli.Alignment.Horizontal = Report.Alignment.Left
                    TextArticoli.Style = StyPiccolo
                    TextArticoli.AddContent("customs tariff " & Prodotto.TariffaDoganale)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(5)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(10)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(10)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(10)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(10)

                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                    CellDati.Width = New Report.RelativeWidth(5)

                End If

            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Sets up the rows table's divider: a centred line of text in a cell with a light-gray top
    ''' border. Inner is set to True, and the TestataFattura parameter is not read in this method.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Report.Table.ITable,
                                 ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)

        Try

            Dim StyPiccolo As New Report.Text.Style(New Graphics.Font("Arial", 8.0!), Graphics.Brushes.Black)

            Dim DividerTabella As Report.Table.IDivider = TablePrincipale.Divider
            ' The divider content is a nested table with no spacing and no padding, so the border
            ' and the text sit tight inside the divider area.
            DividerTabella.Inner = True

            'Cella per divisione tra pagine
            Dim CellDividerTabella As Report.Table.ICell
            CellDividerTabella = DividerTabella.AddCell
            Dim TableDividerTabella As Report.Table.ITable = CellDividerTabella.AddTable
            TableDividerTabella.Spacings.All = 0
            TableDividerTabella.Paddings.All = 0

            Dim RowTableDividerTabella As Report.Table.IRow = TableDividerTabella.AddRow
            Dim CellTableDividerTabella As Report.Table.ICell = RowTableDividerTabella.AddCell
            CellTableDividerTabella.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            CellTableDividerTabella.Alignment.Vertical = Report.Alignment.Middle
            Dim TextTableDividerTabella As Report.Text.IText = CellTableDividerTabella.AddText
            TextTableDividerTabella.Style = StyPiccolo
            TextTableDividerTabella.Alignment = Report.TextAlignment.Center
            ' The continuation text is a fixed Italian string and does not come from the
            ' dictionary.
            TextTableDividerTabella.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            Dim ObjTestata As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            ObjTestata.Chiave = -1

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Wrapper for the totals part of the body. It forwards all of its arguments, and its catch
    ''' logs anything that escapes the totals method.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As OdbcConnection,
                              ByRef Table As Report.Table.ITable,
                              ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita,
                              ByVal ElencoImponibili As Hashtable,
                              ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            'Creazione stili di testo
            Dim StyMedioBold As New Report.Text.Style(New Graphics.Font("Arial", 9.0!, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyMedio As New Report.Text.Style(New Graphics.Font("Arial", 9.0!), Graphics.Brushes.Black)

            'Aggiunta tabella totale fattura
            PDF_Body_TabellaFooter_TotaleFattura(DBData,
                                                 Table,
                                                 TestataFattura,
                                                 ElencoImponibili,
                                                 Intestatario)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Adds the closing totals row to the body table. The first cell holds a VAT summary (code,
    ''' taxable amount, tax, split-payment share) and any exemption note; the second holds up to six
    ''' deadlines; the third holds the withholding and grand totals. When the invoice key is not
    ''' positive, deadlines and totals are skipped and two blank cells take the place of the totals
    ''' cell.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As OdbcConnection,
                                                     ByRef Table As Report.Table.ITable,
                                                     ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita,
                                                     ByVal ElencoImponibili As Hashtable,
                                                     ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            Dim StyMedioBold As New Report.Text.Style(New Graphics.Font("Arial", 9.0!, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyMedio As New Report.Text.Style(New Graphics.Font("Arial", 9.0!), Graphics.Brushes.Black)
            Dim StyPiccoloBold As New Report.Text.Style(New Graphics.Font("Arial", 8.0!, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyPiccolo As New Report.Text.Style(New Graphics.Font("Arial", 8.0!), Graphics.Brushes.Black)
            Dim StyMini As New Report.Text.Style(New Graphics.Font("Arial", 4.0!), Graphics.Brushes.Black)
            Dim StyMicro As New Report.Text.Style(New Graphics.Font("Arial", 6.0!), Graphics.Brushes.Black)
            Dim StyTotale As New Report.Text.Style(New Graphics.Font("Arial", 10.0!), Graphics.Brushes.Black)
            Dim StyTotaleBold As New Report.Text.Style(New Graphics.Font("Arial", 10.0!, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyPiccolino As New Report.Text.Style(New Graphics.Font("Arial", 9.0!), Graphics.Brushes.Black)
            'Creazione row principale pagina
            Dim RowPrincipale As Report.Table.IRow = Table.AddRow
            ' The row's fixed height of 50 applies to all of its cells, so each cell's content has
            ' to fit in that height.
            RowPrincipale.Height = New Report.FixedHeight(50)

            Dim CellaPrincipale As Report.Table.ICell = RowPrincipale.AddCell

            ' Widths 45, 30 and 25 fill the row for a stored invoice; the blank branch at the end
            ' uses 10 and 15 in place of 25.
            CellaPrincipale.Width = New Report.RelativeWidth(45)
            CellaPrincipale.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            CellaPrincipale.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            CellaPrincipale.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellaPrincipale.Paddings.Vertical = 1
            CellaPrincipale.Paddings.Horizontal = 1
            CellaPrincipale.Alignment.Vertical = Report.Alignment.Top

            Dim TableInterna As Report.Table.ITable = CellaPrincipale.AddTable
            Dim RowTableInterna As Report.Table.IRow
            Dim CellTabellaInterna As Report.Table.ICell
            Dim TextTabellaInterna As Report.Text.IText

            ' Caption row of the VAT summary with widths 40/20/20/20; each VAT row below repeats
            ' that split.
            RowTableInterna = TableInterna.AddRow

            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Paddings.Vertical = 1
            CellTabellaInterna.Paddings.Horizontal = 1
            CellTabellaInterna.Width = New Report.RelativeWidth(40)

            TextTabellaInterna = CellTabellaInterna.AddText
            TextTabellaInterna.Style = StyMini

            If Language.ContainsKey("htpdoc_iva") Then
                TextTabellaInterna.AddContent(Language.Item("htpdoc_iva"))
            Else
                TextTabellaInterna.AddContent("iva")
            End If

            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Paddings.Vertical = 1
            CellTabellaInterna.Paddings.Horizontal = 1
            CellTabellaInterna.Width = New Report.RelativeWidth(20)

            TextTabellaInterna = CellTabellaInterna.AddText
            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Right
            TextTabellaInterna.Style = StyMini
            If Language.ContainsKey("htpdoc_imponibile") Then
                TextTabellaInterna.AddContent(Language.Item("htpdoc_imponibile"))
            Else
                TextTabellaInterna.AddContent("imponibile")
            End If

            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Paddings.Vertical = 1
            CellTabellaInterna.Paddings.Horizontal = 1
            CellTabellaInterna.Width = New Report.RelativeWidth(20)

            TextTabellaInterna = CellTabellaInterna.AddText
            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Right
            TextTabellaInterna.Style = StyMini
            If Language.ContainsKey("htpdoc_imposta") Then
                TextTabellaInterna.AddContent(Language.Item("htpdoc_imposta"))
            Else
                TextTabellaInterna.AddContent("imposta")
            End If

            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Paddings.Vertical = 1
            CellTabellaInterna.Paddings.Horizontal = 1
            CellTabellaInterna.Width = New Report.RelativeWidth(20)

            TextTabellaInterna = CellTabellaInterna.AddText
            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Right
            TextTabellaInterna.Style = StyMini
            If Language.ContainsKey("htpdoc_impostasplit") Then
                TextTabellaInterna.AddContent(Language.Item("htpdoc_impostasplit"))
            Else
                TextTabellaInterna.AddContent("imposta split pay.")
            End If

            Dim CoGe As ArrayList
            ' The VAT summary comes from the kernel's stored tax lines for the invoice, not from
            ' the invoice rows drawn earlier; a Nothing or empty list draws only the captions.
            CoGe = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBData, TestataFattura.Chiave)

            If CoGe IsNot Nothing AndAlso CoGe.Count > 0 Then

                Dim ObjAnaAssogg As New PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale
                For Each Riga As PWKernel.FunzioniFattureVendita.CoGeImposteFat In CoGe

                    ' A VAT code that does not resolve throws. That leaves this method through its
                    ' catch, so deadlines and totals are not drawn either.
                    ObjAnaAssogg = FunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DBData, Riga.CodIva)

                    If (ObjAnaAssogg.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & Riga.CodIva)
                    End If

                    RowTableInterna = TableInterna.AddRow

                    CellTabellaInterna = RowTableInterna.AddCell
                    CellTabellaInterna.Paddings.Vertical = 1
                    CellTabellaInterna.Paddings.Horizontal = 1
                    CellTabellaInterna.Width = New Report.RelativeWidth(40)

                    TextTabellaInterna = CellTabellaInterna.AddText
                    TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                    TextTabellaInterna.Style = StyPiccolo
                    ' With an extra description, code and extra description go on the first line,
                    ' joined by " - ", and the description follows after a rich-text line break;
                    ' otherwise a single plain line "code - description" is printed.
                    If (ObjAnaAssogg.DescrizioneAggiuntiva & "").Trim <> "" Then
                        TextTabellaInterna.AddRichContent((ObjAnaAssogg.Codice & "").Trim & " - " & (ObjAnaAssogg.DescrizioneAggiuntiva & "").Trim & "<br>" & (ObjAnaAssogg.Descrizione & "").Trim)
                    Else
                        TextTabellaInterna.AddContent((ObjAnaAssogg.Codice & "").Trim & " - " & (ObjAnaAssogg.Descrizione & "").Trim)
                    End If

                    Dim SplitPayment As Decimal
                    SplitPayment = 0

                    If ObjAnaAssogg.SplitPayment > 0 Then
                        ' The split share is the tax times the percentage. For example a tax of
                        ' 220 with SplitPayment 50 gives 220 / 100 * 50 = 110, while a percentage
                        ' of 0 or less leaves 0.
                        SplitPayment = Riga.Imposta / 100 * ObjAnaAssogg.SplitPayment
                    End If

                    CellTabellaInterna = RowTableInterna.AddCell
                    CellTabellaInterna.Paddings.Vertical = 1
                    CellTabellaInterna.Paddings.Horizontal = 1
                    CellTabellaInterna.Width = New Report.RelativeWidth(20)

                    TextTabellaInterna = CellTabellaInterna.AddText
                    TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Right
                    TextTabellaInterna.Style = StyPiccolo
                    ' Taxable amount, tax and split share are formatted with "N", so they follow
                    ' the current culture's separators.
                    TextTabellaInterna.AddContent(Riga.Importo.ToString("N"))

                    CellTabellaInterna = RowTableInterna.AddCell
                    CellTabellaInterna.Paddings.Vertical = 1
                    CellTabellaInterna.Paddings.Horizontal = 1
                    CellTabellaInterna.Width = New Report.RelativeWidth(20)

                    TextTabellaInterna = CellTabellaInterna.AddText
                    TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Right
                    TextTabellaInterna.Style = StyPiccolo
                    TextTabellaInterna.AddContent(Riga.Imposta.ToString("N"))

                    CellTabellaInterna = RowTableInterna.AddCell
                    CellTabellaInterna.Paddings.Vertical = 1
                    CellTabellaInterna.Paddings.Horizontal = 1
                    CellTabellaInterna.Width = New Report.RelativeWidth(20)

                    TextTabellaInterna = CellTabellaInterna.AddText
                    TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Right
                    TextTabellaInterna.Style = StyPiccolo
                    TextTabellaInterna.AddContent(SplitPayment.ToString("N"))

                Next

            End If

            'Recupero esenzione iva
            Dim ObjDicEsIva As New PWKernel.FunzioniElementi.DichiarazioneEsenzione

            ' Only a positive exemption key is loaded. The resulting declaration is printed only
            ' when its Codice is positive, as a full-width row holding its Nota.
            If TestataFattura.EsenzioneIva > 0 Then
                ObjDicEsIva = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            ElseIf TestataFattura.EsenzioneIva = -1 Then

            End If

            If ObjDicEsIva.Codice > 0 Then

                RowTableInterna = TableInterna.AddRow

                CellTabellaInterna = RowTableInterna.AddCell
                CellTabellaInterna.Paddings.Vertical = 1
                CellTabellaInterna.Paddings.Horizontal = 1
                CellTabellaInterna.Width = New Report.RelativeWidth(100)

                TextTabellaInterna = CellTabellaInterna.AddText
                TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                TextTabellaInterna.Style = StyPiccolo

                TextTabellaInterna.AddContent(ObjDicEsIva.Nota)

            End If

            ' Second cell: deadlines caption followed by up to three rows of two columns each.
            CellaPrincipale = RowPrincipale.AddCell

            CellaPrincipale.Width = New Report.RelativeWidth(30)
            CellaPrincipale.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
            CellaPrincipale.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
            CellaPrincipale.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
            CellaPrincipale.Paddings.Vertical = 1
            CellaPrincipale.Paddings.Horizontal = 1
            CellaPrincipale.Alignment.Vertical = Report.Alignment.Top

            TableInterna = CellaPrincipale.AddTable
            RowTableInterna = TableInterna.AddRow

            CellTabellaInterna = RowTableInterna.AddCell
            CellTabellaInterna.Paddings.Vertical = 1
            CellTabellaInterna.Paddings.Horizontal = 1
            CellTabellaInterna.Width = New Report.RelativeWidth(100)

            TextTabellaInterna = CellTabellaInterna.AddText
            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
            TextTabellaInterna.Style = StyMini
            If Language.ContainsKey("htpdoc_scadenze") Then
                TextTabellaInterna.AddContent(Language.Item("htpdoc_scadenze"))
            Else
                TextTabellaInterna.AddContent("scadenze")
            End If

            Dim FunzioniPagamento As New PWKernel.FunzioniModalitaPagamento(Login)
            Dim Tipoind As Integer = 1

            ' Deadlines and totals are drawn only for a stored invoice with a positive key.
            If TestataFattura.Chiave > 0 Then

                ' SUM of the down payments returns DBNull when there are none, which the check
                ' below turns into 0. This total is subtracted from the invoice amount only when
                ' deadlines have to be computed.
                Dim sqlScadenze As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
                Dim sqlComm As New OdbcCommand(sqlScadenze, DBData)
                sqlComm.Parameters.AddWithValue("CHIAVEFATTURA", TestataFattura.Chiave.ToString)
                Dim ObjValore As Object = sqlComm.ExecuteScalar()
                Dim ValoreSca As Decimal = 0
                If Not ObjValore Is DBNull.Value Then
                    ValoreSca = CDec(ObjValore)
                End If

                'Recupera scadenze
                Dim Scadenze As ArrayList
                ' Stored deadlines take precedence. Only when the list is empty are instalments
                ' calculated from the payment terms.
                Scadenze = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                If Scadenze IsNot Nothing AndAlso Scadenze.Count > 0 Then

                    'Scadenza 1 e 4
                    If Scadenze.Count >= 1 Then
                        ' Layout reads column-wise: index 0 and 3 on the first row, 1 and 4 on the
                        ' second, 2 and 5 on the third. For example with four deadlines the rows
                        ' are [1,4], [2,blank], [3,blank]; a seventh or later deadline is not
                        ' printed.
                        RowTableInterna = TableInterna.AddRow

                        CellTabellaInterna = RowTableInterna.AddCell
                        CellTabellaInterna.Paddings.Vertical = 1
                        CellTabellaInterna.Paddings.Horizontal = 1
                        CellTabellaInterna.Width = New Report.RelativeWidth(50)

                        TextTabellaInterna = CellTabellaInterna.AddText
                        TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                        TextTabellaInterna.Style = StyMicro
                        Dim RecPagamento As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = Scadenze(0)
                        ' Each entry shows the due date converted from yyyyMMdd to dd/MM/yyyy,
                        ' three spaces, then the amount.
                        TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RecPagamento.Importo.ToString("N"))

                        If Scadenze.Count >= 4 Then
                            CellTabellaInterna = RowTableInterna.AddCell
                            CellTabellaInterna.Paddings.Vertical = 1
                            CellTabellaInterna.Paddings.Horizontal = 1
                            CellTabellaInterna.Width = New Report.RelativeWidth(50)

                            TextTabellaInterna = CellTabellaInterna.AddText
                            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                            TextTabellaInterna.Style = StyMicro
                            RecPagamento = Scadenze(3)
                            TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RecPagamento.Importo.ToString("N"))
                        Else
                            ' A single space fills the empty right column so each deadline row
                            ' keeps both cells.
                            CellTabellaInterna = RowTableInterna.AddCell
                            CellTabellaInterna.Paddings.Vertical = 1
                            CellTabellaInterna.Paddings.Horizontal = 1
                            CellTabellaInterna.Width = New Report.RelativeWidth(50)

                            TextTabellaInterna = CellTabellaInterna.AddText
                            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                            TextTabellaInterna.Style = StyMicro
                            TextTabellaInterna.AddContent(" ")
                        End If
                    End If

                    'Scadenza 2 e 5
                    If Scadenze.Count >= 2 Then
                        RowTableInterna = TableInterna.AddRow

                        CellTabellaInterna = RowTableInterna.AddCell
                        CellTabellaInterna.Paddings.Vertical = 1
                        CellTabellaInterna.Paddings.Horizontal = 1
                        CellTabellaInterna.Width = New Report.RelativeWidth(50)

                        TextTabellaInterna = CellTabellaInterna.AddText
                        TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                        TextTabellaInterna.Style = StyMicro
                        Dim RecPagamento As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = Scadenze(1)
                        TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RecPagamento.Importo.ToString("N"))

                        If Scadenze.Count >= 5 Then
                            CellTabellaInterna = RowTableInterna.AddCell
                            CellTabellaInterna.Paddings.Vertical = 1
                            CellTabellaInterna.Paddings.Horizontal = 1
                            CellTabellaInterna.Width = New Report.RelativeWidth(50)

                            TextTabellaInterna = CellTabellaInterna.AddText
                            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                            TextTabellaInterna.Style = StyMicro
                            RecPagamento = Scadenze(4)
                            TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RecPagamento.Importo.ToString("N"))
                        Else
                            CellTabellaInterna = RowTableInterna.AddCell
                            CellTabellaInterna.Paddings.Vertical = 1
                            CellTabellaInterna.Paddings.Horizontal = 1
                            CellTabellaInterna.Width = New Report.RelativeWidth(50)

                            TextTabellaInterna = CellTabellaInterna.AddText
                            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                            TextTabellaInterna.Style = StyMicro
                            TextTabellaInterna.AddContent(" ")
                        End If
                    End If

                    'Scadenza 3 e 6
                    If Scadenze.Count >= 3 Then
                        RowTableInterna = TableInterna.AddRow

                        CellTabellaInterna = RowTableInterna.AddCell
                        CellTabellaInterna.Paddings.Vertical = 1
                        CellTabellaInterna.Paddings.Horizontal = 1
                        CellTabellaInterna.Width = New Report.RelativeWidth(50)

                        TextTabellaInterna = CellTabellaInterna.AddText
                        TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                        TextTabellaInterna.Style = StyMicro
                        Dim RecPagamento As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = Scadenze(2)
                        TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RecPagamento.Importo.ToString("N"))

                        If Scadenze.Count >= 6 Then
                            CellTabellaInterna = RowTableInterna.AddCell
                            CellTabellaInterna.Paddings.Vertical = 1
                            CellTabellaInterna.Paddings.Horizontal = 1
                            CellTabellaInterna.Width = New Report.RelativeWidth(50)

                            TextTabellaInterna = CellTabellaInterna.AddText
                            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                            TextTabellaInterna.Style = StyMicro
                            RecPagamento = Scadenze(5)
                            TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RecPagamento.Importo.ToString("N"))
                        Else
                            CellTabellaInterna = RowTableInterna.AddCell
                            CellTabellaInterna.Paddings.Vertical = 1
                            CellTabellaInterna.Paddings.Horizontal = 1
                            CellTabellaInterna.Width = New Report.RelativeWidth(50)

                            TextTabellaInterna = CellTabellaInterna.AddText
                            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                            TextTabellaInterna.Style = StyMicro
                            TextTabellaInterna.AddContent(" ")
                        End If
                    End If

                Else

                    'Recupera rate
                    Dim Rate As ArrayList = FunzioniPagamento.CalcoloScadenze(TestataFattura.DataFattura,
                                                                              TestataFattura.ModalitaPagamento,
                                                                              TestataFattura.Totale - ValoreSca,
                                                                              TestataFattura.TotaleImposte,
                                                                              Intestatario.AttributiFinanziari,
                                                                              0,
                                                                              0)

                    ' Calculated instalments use the invoice total minus down payments as the base
                    ' and the invoice tax total as a separate argument. For example a total of
                    ' 1000 with 200 already paid passes 800. They are then laid out in the same
                    ' column-wise scheme as stored deadlines.
                    If Rate IsNot Nothing AndAlso Rate.Count > 0 Then

                        'Rata 1 e 4
                        If Rate.Count >= 1 Then
                            RowTableInterna = TableInterna.AddRow

                            CellTabellaInterna = RowTableInterna.AddCell
                            CellTabellaInterna.Paddings.Vertical = 1
                            CellTabellaInterna.Paddings.Horizontal = 1
                            CellTabellaInterna.Width = New Report.RelativeWidth(50)

                            TextTabellaInterna = CellTabellaInterna.AddText
                            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                            TextTabellaInterna.Style = StyMicro
                            Dim RecPagamento As PWKernel.FunzioniModalitaPagamento.Scadenza = Rate(0)
                            ' A calculated instalment shows ValoreRata plus ValoreIva, so the
                            ' printed amount includes its VAT share.
                            TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RecPagamento.ValoreRata + RecPagamento.ValoreIva).ToString("N"))

                            If Rate.Count >= 4 Then
                                CellTabellaInterna = RowTableInterna.AddCell
                                CellTabellaInterna.Paddings.Vertical = 1
                                CellTabellaInterna.Paddings.Horizontal = 1
                                CellTabellaInterna.Width = New Report.RelativeWidth(50)

                                TextTabellaInterna = CellTabellaInterna.AddText
                                TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                                TextTabellaInterna.Style = StyMicro
                                RecPagamento = Rate(3)
                                TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RecPagamento.ValoreRata + RecPagamento.ValoreIva).ToString("N"))
                            Else
                                CellTabellaInterna = RowTableInterna.AddCell
                                CellTabellaInterna.Paddings.Vertical = 1
                                CellTabellaInterna.Paddings.Horizontal = 1
                                CellTabellaInterna.Width = New Report.RelativeWidth(50)

                                TextTabellaInterna = CellTabellaInterna.AddText
                                TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                                TextTabellaInterna.Style = StyMicro
                                TextTabellaInterna.AddContent(" ")
                            End If
                        End If

                        'Rata 2 e 5
                        If Rate.Count >= 2 Then
                            RowTableInterna = TableInterna.AddRow

                            CellTabellaInterna = RowTableInterna.AddCell
                            CellTabellaInterna.Paddings.Vertical = 1
                            CellTabellaInterna.Paddings.Horizontal = 1
                            CellTabellaInterna.Width = New Report.RelativeWidth(50)

                            TextTabellaInterna = CellTabellaInterna.AddText
                            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                            TextTabellaInterna.Style = StyMicro
                            Dim RecPagamento As PWKernel.FunzioniModalitaPagamento.Scadenza = Rate(1)
                            TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RecPagamento.ValoreRata + RecPagamento.ValoreIva).ToString("N"))

                            If Rate.Count >= 5 Then
                                CellTabellaInterna = RowTableInterna.AddCell
                                CellTabellaInterna.Paddings.Vertical = 1
                                CellTabellaInterna.Paddings.Horizontal = 1
                                CellTabellaInterna.Width = New Report.RelativeWidth(50)

                                TextTabellaInterna = CellTabellaInterna.AddText
                                TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                                TextTabellaInterna.Style = StyMicro
                                RecPagamento = Rate(4)
                                TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RecPagamento.ValoreRata + RecPagamento.ValoreIva).ToString("N"))
                            Else
                                CellTabellaInterna = RowTableInterna.AddCell
                                CellTabellaInterna.Paddings.Vertical = 1
                                CellTabellaInterna.Paddings.Horizontal = 1
                                CellTabellaInterna.Width = New Report.RelativeWidth(50)

                                TextTabellaInterna = CellTabellaInterna.AddText
                                TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                                TextTabellaInterna.Style = StyMicro
                                TextTabellaInterna.AddContent(" ")
                            End If
                        End If

                        'Rata 3 e 6
                        If Rate.Count >= 3 Then
                            RowTableInterna = TableInterna.AddRow

                            CellTabellaInterna = RowTableInterna.AddCell
                            CellTabellaInterna.Paddings.Vertical = 1
                            CellTabellaInterna.Paddings.Horizontal = 1
                            CellTabellaInterna.Width = New Report.RelativeWidth(50)

                            TextTabellaInterna = CellTabellaInterna.AddText
                            TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                            TextTabellaInterna.Style = StyMicro
                            Dim RecPagamento As PWKernel.FunzioniModalitaPagamento.Scadenza = Rate(2)
                            TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RecPagamento.ValoreRata + RecPagamento.ValoreIva).ToString("N"))

                            If Rate.Count >= 6 Then
                                CellTabellaInterna = RowTableInterna.AddCell
                                CellTabellaInterna.Paddings.Vertical = 1
                                CellTabellaInterna.Paddings.Horizontal = 1
                                CellTabellaInterna.Width = New Report.RelativeWidth(50)

                                TextTabellaInterna = CellTabellaInterna.AddText
                                TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                                TextTabellaInterna.Style = StyMicro
                                RecPagamento = Rate(5)
                                TextTabellaInterna.AddContent(Date.ParseExact(RecPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RecPagamento.ValoreRata + RecPagamento.ValoreIva).ToString("N"))
                            Else
                                CellTabellaInterna = RowTableInterna.AddCell
                                CellTabellaInterna.Paddings.Vertical = 1
                                CellTabellaInterna.Paddings.Horizontal = 1
                                CellTabellaInterna.Width = New Report.RelativeWidth(50)

                                TextTabellaInterna = CellTabellaInterna.AddText
                                TextTabellaInterna.Alignment.Horizontal = Report.Alignment.Left
                                TextTabellaInterna.Style = StyMicro
                                TextTabellaInterna.AddContent(" ")
                            End If
                        End If

                    End If

                End If

            End If

            'SECONDA CELLA
            If TestataFattura.Chiave > 0 Then

                CellaPrincipale = RowPrincipale.AddCell

                CellaPrincipale.Width = New Report.RelativeWidth(25)
                CellaPrincipale.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
                CellaPrincipale.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
                CellaPrincipale.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
                CellaPrincipale.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellaPrincipale.Paddings.Vertical = 3
                CellaPrincipale.Paddings.Horizontal = 3
                CellaPrincipale.Alignment.Vertical = Report.Alignment.Top

                Dim RowOrizTotaleNetto As Report.Table.IRow
                Dim CellOrizTotaleNetto As Report.Table.ICell
                Dim TextOrizTotaleNetto As Report.Text.IText

                TableInterna = CellaPrincipale.AddTable

                ' The withholding row appears only when TotRitenuta is non-zero, above the grand
                ' total in the same 40/60 split.
                If TestataFattura.TotRitenuta <> 0 Then

                    RowOrizTotaleNetto = TableInterna.AddRow

                    CellOrizTotaleNetto = RowOrizTotaleNetto.AddCell
                    CellOrizTotaleNetto.Paddings.Vertical = 1
                    CellOrizTotaleNetto.Paddings.Horizontal = 1
                    CellOrizTotaleNetto.Width = New Report.RelativeWidth(40)

                    TextOrizTotaleNetto = CellOrizTotaleNetto.AddText
                    TextOrizTotaleNetto.Alignment.Horizontal = Report.Alignment.Right
                    TextOrizTotaleNetto.Style = StyTotaleBold
                    If Language.ContainsKey("htpdoc_totaleritenute") Then
                        TextOrizTotaleNetto.AddContent(Language.Item("htpdoc_totaleritenute"))
                    Else
                        TextOrizTotaleNetto.AddContent("htpdoc_totaleritenute")
                    End If
                    TextOrizTotaleNetto.AddContent(": ")

                    CellOrizTotaleNetto = RowOrizTotaleNetto.AddCell
                    CellOrizTotaleNetto.Width = New Report.RelativeWidth(60)
                    CellOrizTotaleNetto.Paddings.Vertical = 1
                    CellOrizTotaleNetto.Paddings.Horizontal = 1
                    CellOrizTotaleNetto.Alignment.Vertical = Report.Alignment.Top

                    TextOrizTotaleNetto = CellOrizTotaleNetto.AddText
                    TextOrizTotaleNetto.Alignment.Horizontal = Report.Alignment.Right
                    TextOrizTotaleNetto.Style = StyTotaleBold
                    TextOrizTotaleNetto.AddContent(TestataFattura.Valuta & " " & TestataFattura.TotRitenuta.ToString("N2"))

                End If

                RowOrizTotaleNetto = TableInterna.AddRow

                CellOrizTotaleNetto = RowOrizTotaleNetto.AddCell
                CellOrizTotaleNetto.Paddings.Vertical = 1
                CellOrizTotaleNetto.Paddings.Horizontal = 1
                CellOrizTotaleNetto.Width = New Report.RelativeWidth(40)

                TextOrizTotaleNetto = CellOrizTotaleNetto.AddText
                TextOrizTotaleNetto.Alignment.Horizontal = Report.Alignment.Right
                TextOrizTotaleNetto.Style = StyTotaleBold
                If Language.ContainsKey("totale") Then
                    TextOrizTotaleNetto.AddContent(Language.Item("totale"))
                Else
                    TextOrizTotaleNetto.AddContent("totale")
                End If
                TextOrizTotaleNetto.AddContent(": ")

                CellOrizTotaleNetto = RowOrizTotaleNetto.AddCell
                CellOrizTotaleNetto.Width = New Report.RelativeWidth(60)
                CellOrizTotaleNetto.Paddings.Vertical = 1
                CellOrizTotaleNetto.Paddings.Horizontal = 1
                CellOrizTotaleNetto.Alignment.Vertical = Report.Alignment.Top

                TextOrizTotaleNetto = CellOrizTotaleNetto.AddText
                TextOrizTotaleNetto.Alignment.Horizontal = Report.Alignment.Right
                TextOrizTotaleNetto.Style = StyTotaleBold
                ' Grand total equals Totale plus TotaleImposte minus TotRitenuta. For example 1000
                ' + 220 - 200 prints as the currency followed by "1,020.00" under an English
                ' culture. Down payments are not subtracted here.
                TextOrizTotaleNetto.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.TotRitenuta).ToString("N2"))

            Else

                ' Without a stored invoice, two empty cells of widths 10 and 15 take the place of
                ' the 25-wide totals cell, so the row still spans the full width.
                CellaPrincipale = RowPrincipale.AddCell
                CellaPrincipale.Width = New Report.RelativeWidth(10)
                CellaPrincipale.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
                CellaPrincipale.Borders.Left = New Report.Border(Graphics.Pens.LightGray)
                CellaPrincipale.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
                CellaPrincipale.Paddings.Vertical = 3
                CellaPrincipale.Paddings.Horizontal = 3
                CellaPrincipale.Alignment.Vertical = Report.Alignment.Top
                Dim TextTabellaValuta As Report.Text.IText = CellaPrincipale.AddText
                TextTabellaValuta.Alignment.Horizontal = Report.Alignment.Right
                TextTabellaValuta.Style = StyMedioBold
                TextTabellaValuta.AddContent(" ")

                CellaPrincipale = RowPrincipale.AddCell
                CellaPrincipale.Width = New Report.RelativeWidth(15)
                CellaPrincipale.Borders.Top = New Report.Border(Graphics.Pens.LightGray)
                CellaPrincipale.Borders.Right = New Report.Border(Graphics.Pens.LightGray)
                CellaPrincipale.Borders.Bottom = New Report.Border(Graphics.Pens.LightGray)
                CellaPrincipale.Paddings.Vertical = 3
                CellaPrincipale.Paddings.Horizontal = 3
                CellaPrincipale.Alignment.Vertical = Report.Alignment.Top
                Dim TextTotaleNetto As Report.Text.IText = CellaPrincipale.AddText
                TextTotaleNetto.Alignment.Horizontal = Report.Alignment.Right
                TextTotaleNetto.Style = StyMedio
                TextTotaleNetto.AddContent(" ")

            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#End Region


End Class
