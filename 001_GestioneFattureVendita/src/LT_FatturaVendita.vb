' Renders one sales invoice as a PDF with the Siberix report library and returns the path of the
' written file in encrypted form. GeneraStampa opens the company and system connections, loads the
' invoice header and its holder, and picks the label dictionary. It then hands a fresh report to
' PDF, which adds page setup, the shared page header, the repeating footer and a body container.
' The body is built top down: first a nested table whose repeating header holds the title,
' addresses and fiscal data, then a lines table with notes, DDT and reference headings and
' advances, then one totals row. The lines pass fills a Hashtable of taxable amounts per VAT code,
' and the totals builder reads it later to compute tax, deadlines and the printed total, so the
' lines must be built before the totals.
Imports System.IO
Imports Siberix
Imports Siberix.Graphics
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text

''' <summary>
''' Language is a field set by GeneraStampa and read by every builder, so two GeneraStampa calls
''' running at once on one instance would overwrite each other's dictionary.
''' </summary>
Public Class LT_FatturaVendita
    ''' <summary>
    ''' Login supplies both connection strings: DBAziendaString for the invoice data and DBString
    ''' for the shared page header. It also supplies Utente, which every catch block passes to
    ''' LogRecord.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' One helper built from Login in the constructor and shared by all builders. It serves
    ''' dictionaries, paths, encryption, code-to-description lookups, date checks and logging.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    Dim Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Location passed to GetDictionary each time GeneraStampa chooses the Italian or English
    ''' labels. It is stored as given and never changed by this class.
    ''' </summary>
    Dim IndirizzoDictionary As String
    ''' <summary>
    ''' Loads the invoice header, its lines, its notes and its stored deadlines. Every call here
    ''' that takes a connection receives the DBAzienda one opened in GeneraStampa.
    ''' </summary>
    Dim FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    ''' <summary>
    ''' Loads client records, addresses and exemption declarations. Some calls pass the connection
    ''' and some pass only a key, so both overloads are used side by side.
    ''' </summary>
    Dim FunzioniElementi As PWKernel.FunzioniElementi

    ''' <summary>
    ''' Only stores the login and the dictionary location and builds the helpers. No connection is
    ''' opened until GeneraStampa runs, so one instance can print several invoices one after
    ''' another.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
        Login = LoginValue
        ' The helper gets the same login, so its logging and lookups act on the same login as the
        ' rest of the class.
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue

        ' Both kernel helpers are built once per instance, and every invoice printed through this
        ' object reuses them.
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
    End Sub

    ''' <summary>
    ''' Opens DBAzienda for the invoice data and DBEngine for the shared page header. Returns the
    ''' encrypted PDF path, or "" when this method itself fails.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' Both connections are created before the Try so that the Finally block can test and close
        ' whichever one an exception left open.
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBEngine As New Odbc.OdbcConnection

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            ' Opened first. If the DBEngine open below fails, the catch returns "" and the Finally
            ' closes this connection.
            DBAzienda.Open()
            ' DBString is a separate connection string from DBAziendaString. Both connections must
            ' open, or no part of the document is built.
            DBEngine.ConnectionString = Login.DBString
            DBEngine.Open()

            Dim TestataDocumento As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            ' The header is read on DBAzienda, the same connection passed down to every builder
            ' that queries invoice data.
            TestataDocumento = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBAzienda, ChiaveFattura)
            ' A key of 0 or less means the header was not found. Throwing here skips the PDF, and
            ' the caller gets "".
            If TestataDocumento.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")
            ' This copy of the holder is loaded with flag 0. It decides the label language and the
            ' footer notice, and its AttributiFinanziari reach the computed instalments in the
            ' totals section.
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, TestataDocumento.IntestatarioOriginale, 0, False, False, False, False, False)
            ' Nation 0 and nation 82 get the "it" dictionary; any other code gets "en". Every
            ' label lookup below falls back to an Italian literal when its key is absent from the
            ' chosen dictionary, so an absent English key prints Italian text.
            If Intestatario.Nazione = 0 OrElse Intestatario.Nazione = 82 Then
                ' GetDictionary's result replaces the field outright, so labels from a previous
                ' invoice in another language do not carry over.
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            Else
                ' Any nation value other than 0 and 82, including negative values, gets the
                ' English dictionary.
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            End If
            'IMPOSTO IL FILENAME
            Dim PDFFileName As String = "FTV_" & TestataDocumento.NumeroFattura & "_" & TestataDocumento.DataFattura & ".pdf"
            ' The file is FTV_<number>_<date>.pdf in the GENERIC root folder, so printing the same
            ' invoice again targets the same path.
            Dim PDFFilePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Root, "GENERIC") & PDFFileName
            'CREO IL PDF
            Dim Report As New Siberix.Report.Report
            ' Every private builder catches and logs its own exceptions. A failure while building
            ' the body therefore still lets Publish run on a partial document, and its encrypted
            ' path is returned. An empty string comes back only for failures raised in this
            ' method: connections, header load, path or publish.
            Me.PDF(DBAzienda, DBEngine, Report, TestataDocumento, Intestatario)
            'SALVO IL PDF SU DISCO
            Report.Publish(PDFFilePath, Siberix.Report.FileFormat.PDF)
            'CHIUDO DB
            DBAzienda.Close()
            ' Both connections stay open until Publish has written the file, because the builders
            ' called from PDF read from them throughout the build.
            DBEngine.Close()
            'RITORNO IL NOME DEL DOCUMENTO CREATO
            Return Utility.CryptData(PDFFilePath)
        Catch ex As Exception
            ' Failures logged here include opening either connection, the missing header, path
            ' creation, Publish and encryption. Each one is logged with the user from Login before
            ' "" is returned.
            Utility.LogRecord(ex, Login.Utente)
            ' The caller must treat an empty string as failure, since a successful call always
            ' returns the encrypted path instead.
            Return ""
        Finally
            ' On success Close has already run. The state test makes Finally close only what an
            ' exception left open.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            ' An exception raised before the Close calls above leaves a connection open. The state
            ' test closes it here without closing an already closed one.
            If DBEngine.State <> ConnectionState.Closed Then DBEngine.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the section in this order: page setup, shared header, repeating footer with page
    ''' numbering, then the body container. Exceptions are logged and not rethrown.
    ''' </summary>
    Private Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Runs after GeneraStampa has loaded the header and holder and set Language. Every builder
        ' reached from here reads that field for its captions.
        Try
            '-----------------
            'SECTION CREATION
            '-----------------
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            ' One section for the whole invoice. The page size and orientation set here apply to
            ' every page, including those the lines table spills onto.
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait
            '------------------------
            'FAI HEADER LT DA METODO
            '------------------------
            Dim ReportKernel As PWKernel.Report = New PWKernel.Report(Me.Login)
            ' DBSys, the Login.DBString connection, feeds only the shared header. Every invoice
            ' query below uses DBData.
            ReportKernel.LT_Header_V(Section, DBSys)
            '------------------
            'FOOTER (PAGINATO)
            '------------------
            Me.PDF_Footer(Section, TestataFattura, Intestatario)
            '-------------------------------
            'CORPO DEL DOCUMENTO
            'CONTENITORE NON STANDARDIZZATO
            '-------------------------------
            Dim Container As IContainer = Section.AddContainer("ContainerDati")
            ' The container is passed by value, but the builders only add content to it, so
            ' everything they add ends up in this section.
            Me.PDF_Body(DBData, Container, TestataFattura, Intestatario)
        Catch ex As Exception
            ' Logged with the same user as every other catch. Control then returns to
            ' GeneraStampa, which still publishes whatever was built.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a page header of height 60 with Repeat set. It holds an optional logo at 10,10 sized
    ''' 200 by 70, a bold line at 245,12, an address block at 245,22 and a register block at 470,30.
    ''' Only three captions come from Language, each with an Italian fallback, and everything else
    ''' is a fixed literal.
    ''' </summary>
    Private Sub PDF_Header(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim StyleValue1 As New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim StyleValue2 As New Siberix.Report.Text.Style(New Font("Arial", 7), Brushes.Black)

            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader
            ' With Repeat set to true, the library draws this header on each page of the section,
            ' not only on the first.
            Header.Repeat = True
            Header.Height = 60
            '-----------
            'LOGO AZIENDA
            '-----------
            Dim LogoFileName As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Img, "GENERIC") & "LogoAzienda.png"
            ' When the logo file is absent, no image is added and the text blocks keep their fixed
            ' positions, so the left area stays blank.
            If System.IO.File.Exists(LogoFileName) = True Then
                Dim LogoImage As New Siberix.Graphics.Image(LogoFileName)
                ' Placed at 10,10 inside the header. Width and height are then fixed at 200 by 70,
                ' whatever the image's own size.
                Dim LogoIImage As Siberix.Report.IImage = Header.AddImage(LogoImage, 10, 10)
                LogoIImage.Width = New Siberix.Report.FixedWidth(200)
                LogoIImage.Height = New Siberix.Report.FixedHeight(70)
            End If
            '--------------------
            'PARTE CENTRALE CELLA
            '--------------------
            Dim CenterCellText As Siberix.Report.Text.IText = Header.AddText(245, 12)
            CenterCellText.Style = StyleValue1
            CenterCellText.Alignment = Siberix.Report.TextAlignment.Left
            CenterCellText.AddContent("Azienda Esempio S.r.l. ad unico socio")
            '---------------------
            CenterCellText = Header.AddText(245, 22)
            CenterCellText.Style = StyleValue2
            CenterCellText.Alignment = Siberix.Report.TextAlignment.Left
            ' Built as one string with NewLine separators, so the four address and contact lines
            ' go into one text element with one style.
            Dim CenterValue1 As String = ""
            If Language.ContainsKey("htpdoc_sedelegale") = True Then
                CenterValue1 = CenterValue1 & Language.Item("htpdoc_sedelegale")
            Else
                CenterValue1 = CenterValue1 & "Sede Legale"
            End If
            ' The address literals are fixed. Only the caption before each colon comes from
            ' Language.
            CenterValue1 = CenterValue1 & ": Via Esempio, 1  00100  Città (XX)" & System.Environment.NewLine
            If Language.ContainsKey("htpdoc_sedeoperativa") = True Then
                CenterValue1 = CenterValue1 & Language.Item("htpdoc_sedeoperativa")
            Else
                CenterValue1 = CenterValue1 & "Sede Operativa"
            End If
            CenterValue1 = CenterValue1 & ": Via Esempio, 2  00100  Città (XX) " & System.Environment.NewLine
            CenterValue1 = CenterValue1 & "Tel. +39/00/0000000" & System.Environment.NewLine
            If Language.ContainsKey("lt_ufamministrazione") = True Then
                CenterValue1 = CenterValue1 & Language.Item("lt_ufamministrazione")
            Else
                CenterValue1 = CenterValue1 & "Uff. Amministrazione"
            End If
            CenterValue1 = CenterValue1 & ": amministrazione@azienda.example" & System.Environment.NewLine
            ' One AddContent for the whole block keeps all its lines in the single text element
            ' placed at 245,22.
            CenterCellText.AddContent(CenterValue1)
            '----------------------
            'PARTE DESTRA DELLA CELLA
            '----------------------
            CenterCellText = Header.AddText(470, 30)
            CenterCellText.Style = StyleValue2
            CenterCellText.Alignment = Siberix.Report.TextAlignment.Left
            ' The right-hand block is three fixed lines joined with NewLine, and none of them is
            ' translated.
            Dim RightValue As String = "Cap. soc. i.v. euro 10.000,00"
            RightValue = RightValue & System.Environment.NewLine & "R.E.A. nr. XX-000000"
            RightValue = RightValue & System.Environment.NewLine & "C.F. / P.IVA 00000000000"
            CenterCellText.AddContent(RightValue)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Repeating page footer: a notice row under one condition, plus the page counter attached to
    ''' the whole section.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' One 8-point style is shared by the notice row and the page counter.
            Dim StyleValue1 As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
            '-----------------------------------------
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            ' With Repeat set to true, the footer is drawn on every page of the section.
            Footer.Repeat = True
            Footer.Height = 20

            ' The table sits at position 10,0 inside the footer, with a fixed width of 575 rather
            ' than a relative one.
            Dim FooterTable As Siberix.Report.Table.ITable = Footer.AddTable(10, 0)
            FooterTable.Width = New FixedWidth(575)
            ' A light gray top border separates the footer from the body.
            FooterTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


            ' DataFattura is compared as a yyyyMMdd integer, so the threshold is a plain numeric
            ' comparison. The notice row prints only for nation 82 on or after that value; other
            ' invoices get no row in this table.
            If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
                ' Example: nation 82 with DataFattura 20190315 passes both tests and gets the row.
                ' The same nation with 20181231, or nation 0 with any date, gets none.
                Dim Row As Siberix.Report.Table.IRow = FooterTable.AddRow
                Dim Cell1 As Siberix.Report.Table.ICell = Row.AddCell()
                Cell1.Width = New RelativeWidth(80)
                Dim CellText As Siberix.Report.Text.IText = Cell1.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellText.Alignment.Vertical = Siberix.Report.Alignment.Middle
                CellText.Style = StyleValue1
                ' The notice text is a fixed Italian literal with a space at each end, and it is
                ' not looked up in Language.
                CellText.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If

            '-----------------------
            Dim PageNumber As Siberix.Report.Section.PageNumbering = New Siberix.Report.Section.PageNumbering
            ' The template is fixed Italian text and does not follow Language. The library fills
            ' {0} and {1} with the page numbers.
            PageNumber.Template = "Pagina {0} di {1}"
            PageNumber.Style = StyleValue1
            PageNumber.OffsetY = 9
            PageNumber.Continue = False
            PageNumber.SkipFirst = False

            ' Numbering is attached to the section rather than to the footer table, so it appears
            ' whether or not the notice row was added.
            Section.PageNumbering = PageNumber
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the outer full-width table of the body, with spacings of 20 at the top, right and
    ''' left and 5 at the bottom. Its first row holds the header-and-lines block and its next row
    ''' the totals, in the order the two builders below are called.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim ContainerTable As Siberix.Report.Table.ITable = Container.AddTable
            ' RelativeWidth(100) makes the table span the container. Every inner relative width is
            ' then measured against it.
            ContainerTable.Width = New RelativeWidth(100)
            ContainerTable.Spacings.Top = 20
            ContainerTable.Spacings.Right = 20
            ContainerTable.Spacings.Left = 20
            ContainerTable.Spacings.Bottom = 5
            '---------------------------------------------
            Dim ListaImponibili As New Hashtable
            ' ListaImponibili starts empty and is filled line by line inside PDF_Body_Dati. The
            ' totals call after it depends on that, because the tax and the printed total come
            ' only from this table.
            PDF_Body_Dati(DBData, ContainerTable, TestataFattura, ListaImponibili)
            '---------------------------------------------
            PDF_Body_TabellaFooter(DBData, ContainerTable, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row whose cell holds a nested table. Its repeating header carries the title,
    ''' addresses and fiscal data, and its body carries the lines table, so this header recurs on
    ''' every page the lines span.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable)
        ' The holder is reloaded here, a blank Codice is checked, and then the header and the
        ' lines are added to one nested table, in that order.
        Try
            '----------------
            'RIGA TABELLA PDF
            '----------------
            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow

            '------------------
            'INTESTAZIONE CELLA
            '------------------
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            ' TabellaIntestazione is the nested table both builders write to. The first fills its
            ' header and the second appends its body row.
            Dim TabellaIntestazione = Cell.AddTable
            ' Zero spacing lets the header tables and the lines table sit flush inside the outer
            ' table's cell.
            TabellaIntestazione.Spacings.All = 0
            ' Declared here because this method does not receive the holder as an argument. It is
            ' reloaded below and passed to both builders.
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi
            ' Reloads the invoice holder with a different flag set from the copy loaded in
            ' GeneraStampa. The address and tax-code cells read this copy; the totals section
            ' reads the other.
            Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, 3, False, True, False, False, False)
            ' A blank Codice skips both the header block and the lines through this method's
            ' catch. The totals section still runs, but with an empty VAT table, so no tax rows
            ' print and the total is the bare header Totale.
            If (Intestatario.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            ' Runs before the lines builder. If it fails, its own catch logs the error and the
            ' lines still print.
            Me.PDF_Body_Dati_Intestazione(DBData, TabellaIntestazione, TestataFattura, Intestatario)

            '------------------
            'CORPO DOC VENDITA
            '------------------
            Me.PDF_Body_Dati_RigheDoc(DBData, TabellaIntestazione, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            ' Besides the blank-Codice case, this catch sees only failures in this method's own
            ' steps, because both builders it calls catch their own exceptions.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the repeating header of the nested table. The title and address tables and then the
    ''' fiscal-data table are stacked in one header cell.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Builds two tables in the one header cell: TableHead1 with the title and addresses, then
        ' Table2 with the fiscal data. They are added in that order, so the addresses print above
        ' the fiscal rows.
        Try
            '---------------------------
            'DEFINIZIONI STILI DI TESTO
            '---------------------------
            Dim StyleValue1 As New Siberix.Report.Text.Style(New Font("Arial", 11, FontStyle.Bold), Brushes.Black)
            Dim StyleValue11 As New Siberix.Report.Text.Style(New Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim StyleValueBold As New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            ' StyleValue1 (11 bold) is the title, StyleValueBold (8 bold) the number and date
            ' values, StyleValue2 (8 plain) the other values and StyleValue3 (5 point) the small
            ' captions.
            Dim StyleValue2 As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
            Dim StyleValue3 As New Siberix.Report.Text.Style(New Font("Arial", 5), Brushes.Black)
            ' TextCell is reused for every text element below. Each AddText points it at a new
            ' element, so alignment and style are set again after each one.
            Dim TextCell As Siberix.Report.Text.IText

            '-----------------------------------------------
            'CREA LA TABELLA PER I DATI DI INTESTAZIONE
            '-----------------------------------------------
            'SU OGNI PAGINA CHE PRESUPPONE DI PIU PAGINE.
            '--------------------------------------
            Dim Header As Siberix.Report.Table.IHeader
            ' Both tables added to CellHeader below sit in this header, so the title, addresses
            ' and fiscal rows all repeat together.
            Header = TablePrincipale.Header
            Header.Repeat = True
            '-----------------------------------------------
            'CREA LA CELLA CHE CHE CONTIENE SOLO I DATI DEL DOCUMENTO
            '-----------------------------------------------
            'SU OGNI PAGINA CHE PRESUPPONE DI PIU PAGINE.
            Dim CellHeader As Siberix.Report.Table.ICell = Header.AddCell
            Dim TableHead1 As Siberix.Report.Table.ITable
            ' TableHead1 is the first table in the header cell. Table2 is added after it in the
            ' same cell.
            TableHead1 = CellHeader.AddTable
            ' TipoDoc is the TIPOCAUSALE of the invoice causale. The value "N" switches the title
            ' and the number and date labels to the credit-note wording. Otherwise PreFattura
            ' chooses the pre-invoice title over the invoice title.
            Dim TipoDoc As String = "" & Me.Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True) & ""
            ' One row with two cells: the title cell and the address cell.
            Dim Row As Siberix.Report.Table.IRow = TableHead1.AddRow
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            ' Title cell 40, address cell 60. The address table inside splits 50/50 between
            ' billing and shipping.
            Cell.Width = New RelativeWidth(40)

            Dim Table3 As Siberix.Report.Table.ITable
            ' The title sits in its own one-cell table inside the 40-wide cell.
            Table3 = Cell.AddTable
            Dim Row31 As Siberix.Report.Table.IRow = Table3.AddRow
            Dim Cell31 As Siberix.Report.Table.ICell = Row31.AddCell
            Cell31.Width = New RelativeWidth(100)
            ' A top padding of 25 lowers the title inside its cell, and a left padding of 3
            ' matches the other cells' horizontal padding.
            Cell31.Paddings.Top = 25
            Cell31.Paddings.Left = 3

            TextCell = Cell31.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextCell.Style = StyleValue1
            ' Example: a causale whose TIPOCAUSALE is "N" prints the credit-note title even when
            ' PreFattura is true, because PreFattura is checked only when the type is not "N".
            If TipoDoc = "N" Then 'IN FUNZIONE DELLA TIPOLOGIA DI FATTURA CAMBIA LA DESCRIZIONE
                If Language.ContainsKey("htpdoc_notaaccredito") = True Then
                    TextCell.AddContent(Language.Item("htpdoc_notaaccredito"))
                Else
                    TextCell.AddContent("NOTA ACCREDITO")
                End If
            Else
                If TestataFattura.PreFattura = True Then
                    If Language.ContainsKey("htpdoc_prefatturavendita") = True Then
                        TextCell.AddContent(Language.Item("htpdoc_prefatturavendita"))
                    Else
                        TextCell.AddContent("PREFATTURA VENDITA")
                    End If
                Else
                    If Language.ContainsKey("htpdoc_fatturavendita") = True Then
                        TextCell.AddContent(Language.Item("htpdoc_fatturavendita"))
                    Else
                        TextCell.AddContent("FATTURA VENDITA")
                    End If
                End If
            End If

            '-----------------------------------------------
            'CREA LA CELLA CHE CHE CONTIENE SOLO I DATI CLIENTE
            '-----------------------------------------------
            'SU OGNI PAGINA CHE PRESUPPONE DI PIU PAGINE.
            Dim IntestazionePrincipale = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, 3, False, True, False, False, False)
            ' A billing client without a Codice ends the header block here, through this method's
            ' catch, after the title has already been placed.
            If (IntestazionePrincipale.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            ' Starts as a new empty record. When RifClieSped holds several accounts, it stays
            ' empty, and the shipping cell does not use it because that cell's first branch also
            ' requires a single account.
            Dim IntestazioneAlternativa = New PWKernel.FunzioniElementi.AnagraficaElementi
            ' Only a single shipping account (no comma) is looked up. An empty RifClieSped also
            ' splits into one element, so the lookup runs and, finding no Codice, falls back to
            ' the billing client. With several comma-separated accounts, IntestazioneAlternativa
            ' stays a new empty record.
            If TestataFattura.RifClieSped.Split(",").Count = 1 Then 'cerco l'anagrafica solo se c'è un solo conto
                ' Uses DBData like the billing lookup, with the same flag set 3.
                IntestazioneAlternativa = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, 3, False, True, False, False, False)
                ' After this fallback, the shipping cell shows the billing client's name over the
                ' address found through IndirizzoClieSped, when that key is positive.
                If (IntestazioneAlternativa.Codice & "").Trim = "" Then IntestazioneAlternativa = IntestazionePrincipale
            End If

            ' The address cell takes the remaining 60 of the row.
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(60)
            Dim Table4 As Siberix.Report.Table.ITable
            Table4 = Cell.AddTable
            ' Row one of the address table holds the two captions. Row two, added below, holds the
            ' two addresses.
            Dim Row4 As Siberix.Report.Table.IRow = Table4.AddRow

            'CELLA DENOMINAZIONE CLIENTE FATTURAZIONE
            Dim Cell4 As Siberix.Report.Table.ICell = Row4.AddCell
            ' The caption row draws the top edge of the box. Billing has left, right and top
            ' borders and shipping only right and top, so the line between them is drawn once.
            Cell4.Paddings.Vertical = 2
            Cell4.Paddings.Horizontal = 3
            Cell4.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell4.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell4.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell4.Width = New RelativeWidth(50)
            TextCell = Cell4.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' Captions use the 5-point style, while the names and addresses in the next row use 8
            ' point.
            TextCell.Style = StyleValue3
            If Language.ContainsKey("htpdoc_indirizzofatturazione") = True Then
                TextCell.AddContent(Language.Item("htpdoc_indirizzofatturazione"))
            Else
                TextCell.AddContent("indirizzo fatturazione")
            End If

            'CELLA DENOMINAZIONE CLIENTE SPEDIZIONE
            Cell4 = Row4.AddCell
            Cell4.Paddings.Vertical = 2
            Cell4.Paddings.Horizontal = 3
            Cell4.Width = New RelativeWidth(50)
            Cell4.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell4.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell4.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            If Language.ContainsKey("htpdoc_indirizzospedizione") = True Then
                TextCell.AddContent(Language.Item("htpdoc_indirizzospedizione"))
            Else
                TextCell.AddContent("indirizzo spedizione")
            End If

            'CELLA DENUMINAZIONE E INDIRIZZO CLIENTE FATTURAZIONE
            Row4 = Table4.AddRow
            ' Second row of the address table, holding the names and addresses under their
            ' captions.
            Cell4 = Row4.AddCell
            Cell4.Paddings.Vertical = 2
            Cell4.Paddings.Horizontal = 3
            Cell4.Width = New RelativeWidth(50)
            ' Left and right borders, with no top or bottom, continue the box sides down from the
            ' caption row. No cell in this table draws a bottom edge.
            Cell4.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell4.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell4.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue2
            ' Without an address key, only the billing client's name prints.
            If TestataFattura.IndirizzoClieFatt > 0 Then
                ' The text has four lines: name, street and number, postal code with town and
                ' province, then the nation's DESCRIZIONE from an_nazioni. Empty parts keep their
                ' separators, so an address with no Via or Civico still prints ", " on the second
                ' line.
                Dim IND = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)
                Dim TheIndirizzoFatt As String = IntestazionePrincipale.RagioneSociale & System.Environment.NewLine
                TheIndirizzoFatt = TheIndirizzoFatt & IND.Via & ", " & IND.Civico & System.Environment.NewLine
                TheIndirizzoFatt = TheIndirizzoFatt & IND.CAP & " " & IND.Localita & " " & IND.Provincia & System.Environment.NewLine
                ' The "" & ... & "" wrapper turns a Nothing lookup result into an empty string
                ' before ToString is called on it.
                TheIndirizzoFatt = TheIndirizzoFatt & ("" & Me.Utility.GetCodeValue(DBData, "an_nazioni", IND.Nazione, "CODICE", "DESCRIZIONE", False) & "").ToString
                TextCell.AddContent(TheIndirizzoFatt)
            Else
                ' With no address key, the cell holds only the name, with no trailing line break.
                Dim TheIndirizzoFatt As String = IntestazionePrincipale.RagioneSociale
                TextCell.AddContent(TheIndirizzoFatt)
            End If

            'CELLA DENUMINAZIONE E INDIRIZZO CLIENTE SPEDIZIONE
            Cell4 = Row4.AddCell
            Cell4.Paddings.Vertical = 2
            Cell4.Paddings.Horizontal = 3
            Cell4.Width = New RelativeWidth(50)
            Cell4.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell4.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue2
            ' Precedence for the shipping address: first, the single shipping account with its
            ' address key, printed under that account's name. Next, the first address of
            ' Intestatario, the holder loaded in PDF_Body_Dati, not the billing client. Last, the
            ' holder's name alone.
            If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then 'recupero i dati del conto spediz, (solo se ho 1 conto)
                ' This address lookup passes only the key, while the billing lookup above also
                ' passes DBData.
                Dim IND = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                Dim TheIndirizzoSped As String = IntestazioneAlternativa.RagioneSociale & System.Environment.NewLine
                TheIndirizzoSped = TheIndirizzoSped & IND.Via & ", " & IND.Civico & System.Environment.NewLine
                TheIndirizzoSped = TheIndirizzoSped & IND.CAP & " " & IND.Localita & " " & IND.Provincia & System.Environment.NewLine
                TheIndirizzoSped = TheIndirizzoSped & ("" & Me.Utility.GetCodeValue(DBData, "an_nazioni", IND.Nazione, "CODICE", "DESCRIZIONE", False) & "").ToString
                ' Printed under the shipping account's name. That name can be the billing
                ' client's, when the account lookup found no Codice.
                TextCell.AddContent(TheIndirizzoSped)
            ElseIf Intestatario.Indirizzi.Count > 0 Then 'Altrimenti recupero l'indirizzo dell'intestatario principale
                ' Only the first of the holder's addresses is used, cast from the list's element
                ' type.
                Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = CType(Intestatario.Indirizzi.Item(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                ' The holder's name is used here, not the billing client's, even though the
                ' billing cell beside it prints the billing client.
                Dim TheIndirizzoSped As String = Intestatario.RagioneSociale & System.Environment.NewLine
                TheIndirizzoSped = TheIndirizzoSped & Indirizzo.Via & ", " & Indirizzo.Civico & System.Environment.NewLine
                TheIndirizzoSped = TheIndirizzoSped & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia & System.Environment.NewLine
                TheIndirizzoSped = TheIndirizzoSped & ("" & Me.Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False) & "").ToString
                TextCell.AddContent(TheIndirizzoSped)
            Else
                ' With no usable shipping address and no holder address, only the holder's name
                ' prints, followed by a line break.
                Dim TheIndirizzoSped As String = Intestatario.RagioneSociale & System.Environment.NewLine
                TextCell.AddContent(TheIndirizzoSped)
            End If

            '-------------------------------------------------
            'CELLA DATI FISCALI E DATI FATTURA
            '-------------------------------------------------
            Dim Table2 As Siberix.Report.Table.ITable
            ' Second table in the same header cell, below the addresses. The title and value rows
            ' use widths 15+15+15+25+15+15 = 100, and the payment and weight rows use
            ' 23+22+25+15+15 = 100. Values must keep the widths of their title row.
            Table2 = CellHeader.AddTable
            '------------------------------
            'PRIMA RIGA DI DATI FISCALI
            'TITOLI
            '------------------------------
            Row = Table2.AddRow
            ' Each caption cell sets top and right borders, and the first also sets left. The
            ' caption row therefore forms the top of the fiscal box, and the value row below adds
            ' sides without a top.
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            ' The same TipoDoc test as the title sets the captions of the first two columns, so
            ' the title and these captions always agree.
            If TipoDoc = "N" Then 'IN FUNZIONE DELLA TIPOLOGIA DI FATTURA CAMBIA LA TESTATA DEI DATI
                If Language.ContainsKey("htpdoc_numeronota") = True Then
                    TextCell.AddContent(Language.Item("htpdoc_numeronota"))
                Else
                    TextCell.AddContent("NUMERO NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_numerofattura") = True Then
                    TextCell.AddContent(Language.Item("htpdoc_numerofattura"))
                Else
                    TextCell.AddContent("NUMERO FATTURA")
                End If
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            If TipoDoc = "N" Then 'IN FUNZIONE DELLA TIPOLOGIA DI FATTURA CAMBIA LA TESTATA DEI DATI
                If Language.ContainsKey("htpdoc_datanota") = True Then
                    TextCell.AddContent(Language.Item("htpdoc_datanota"))
                Else
                    TextCell.AddContent("DATA NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_datafattura") = True Then
                    TextCell.AddContent(Language.Item("htpdoc_datafattura"))
                Else
                    TextCell.AddContent("DATA FATTURA")
                End If
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            If Language.ContainsKey("htpdoc_cliente") = True Then
                TextCell.AddContent(Language.Item("htpdoc_cliente"))
            Else
                TextCell.AddContent("CLIENTE")
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(25)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            If Language.ContainsKey("htpdoc_causale") = True Then
                TextCell.AddContent(Language.Item("htpdoc_causale"))
            Else
                TextCell.AddContent("CAUSALE")
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            If Language.ContainsKey("htpdoc_partitaiva") = True Then
                TextCell.AddContent(Language.Item("htpdoc_partitaiva"))
            Else
                TextCell.AddContent("P.IVA")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            If Language.ContainsKey("htpdoc_codicefiscale") = True Then
                TextCell.AddContent(Language.Item("htpdoc_codicefiscale"))
            Else
                TextCell.AddContent("COD.FIS.")
            End If


            '------------------------------
            'SECONDA RIGA DI DATI FISCALI
            'VALORI
            '------------------------------
            Row = Table2.AddRow
            ' Values row: the same six widths as the captions, a left border on the first cell and
            ' right borders on all, so the columns line up under their captions.
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValueBold
            ' The number is printed as stored, in the bold 8-point style shared with the date.
            TextCell.AddContent(TestataFattura.NumeroFattura)


            ' Date value cell. The invoice date is stored as a yyyyMMdd integer, the same value
            ' the footer compares with 20190101.
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValueBold
            ' When Utility.IsDate rejects the value, the cell gets a single space and ParseExact
            ' is never reached.
            If Me.Utility.IsDate(TestataFattura.DataFattura) = True Then
                ' ParseExact with a new DateTimeFormatInfo reads the stored yyyyMMdd value the
                ' same way under any current culture. In the output pattern, "/" is replaced by
                ' the current culture's date separator.
                TextCell.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
            Else
                TextCell.AddContent(" ")
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue2
            ' Shows IntestatarioOriginale under the client label. The billing address above comes
            ' from ClienteFatturazione, which can be a different account.
            TextCell.AddContent(TestataFattura.IntestatarioOriginale)

            ' Causale description cell, width 25, the widest of the six columns.
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(25)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue2
            ' Without a causale, the cell gets no text.
            If (TestataFattura.Causale & "").Trim <> "" Then
                ' Example: a causale code prints its DESCRIZIONE from an_causaliven. TIPOCAUSALE,
                ' which chose the title wording, comes from the same table row.
                TextCell.AddContent("" & Me.Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True) & "")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue2
            ' The VAT number and the tax code come from the holder record. A blank value or "0"
            ' prints a single space.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                TextCell.AddContent(Intestatario.PartitaIVA)
            Else
                TextCell.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue2
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                TextCell.AddContent(Intestatario.CodiceFiscale)
            Else
                TextCell.AddContent(" ")
            End If

            '------------------------------
            'TERZA RIGA DI DATI FISCALI
            'VALORI
            '------------------------------
            Row = Table2.AddRow
            ' The third row switches to five columns of 23, 22, 25, 15 and 15 with a top border.
            ' It closes the rows above and starts the payment and weight captions.
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(23)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            If Language.ContainsKey("htpdoc_modalitapagamento") = True Then
                TextCell.AddContent(Language.Item("htpdoc_modalitapagamento"))
            Else
                TextCell.AddContent("MODALITA' DI PAGAMENTO")
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(22)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            If Language.ContainsKey("htpdoc_modalitaconsegna") = True Then
                TextCell.AddContent(Language.Item("htpdoc_modalitaconsegna"))
            Else
                TextCell.AddContent("MODALITA CONSEGNA")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(25)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            If Language.ContainsKey("htpdoc_modalitaspedizione") = True Then
                TextCell.AddContent(Language.Item("htpdoc_modalitaspedizione"))
            Else
                TextCell.AddContent("MODALITA SPEDIZIONE")
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            If Language.ContainsKey("htpdoc_pesonetto") = True Then
                TextCell.AddContent(Language.Item("htpdoc_pesonetto"))
            Else
                TextCell.AddContent("PESO NETTO")
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue3
            If Language.ContainsKey("htpdoc_pesolordo") = True Then
                TextCell.AddContent(Language.Item("htpdoc_pesolordo"))
            Else
                TextCell.AddContent("PESO LORDO")
            End If

            '------------------------------
            'QUARTA RIGA DI DATI FISCALI
            'VALORI
            '------------------------------
            Row = Table2.AddRow
            ' The fourth row holds the values under those captions and adds bottom borders,
            ' closing the fiscal box.
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(23)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue2
            ' A blank payment, delivery or shipping code prints a space and skips the lookup.
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                ' Each lookup maps the stored code to its DESCRIZIONE in the matching table:
                ' an_modpag here, then an_modcons and an_modsped.
                TextCell.AddContent("" & Me.Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "")
            Else
                TextCell.AddContent(" ")
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(22)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue2
            If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
                TextCell.AddContent("" & Me.Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True) & "")
            Else
                TextCell.AddContent(" ")
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(25)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue2
            If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                TextCell.AddContent("" & Me.Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True) & "")
            Else
                TextCell.AddContent(" ")
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            ' Both weight cells are right-aligned, unlike the other fiscal values.
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleValue2
            ' A net weight of 0 or less prints a space.
            If TestataFattura.PesoNetto > 0 Then
                ' Example: 12.5 prints "12.50 KG" under a culture that uses a point for decimals.
                ' N2 also adds group separators, as in "1,250.00 KG".
                TextCell.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
            Else
                TextCell.AddContent(" ")
            End If


            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextCell = Cell.AddText()
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleValue2
            If TestataFattura.PesoLordo > 0 Then
                ' The gross weight shown includes the pallet weight, but only when PesoLordo
                ' itself is above 0. Example: 120 plus 15 of pallet prints "135.00 KG". With
                ' PesoLordo 0 the cell gets a space, whatever the pallet weight.
                TextCell.AddContent((TestataFattura.PesoLordo + TestataFattura.PesoPallet).ToString("N2") & " KG")
            Else
                TextCell.AddContent(" ")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the lines table nested in a second row of the header table. Its own repeating header
    ''' holds the column titles, followed by notes, lines, bottom notes, advances and a closing row.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            'RIGA TABELLA PDF
            '----------------
            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow

            '------------------
            'INTESTAZIONE CELLA
            '------------------
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            ' The lines table. Its header, body rows, divider and closing row are all added to it
            ' by the calls below.
            Dim TabellaIntestazione = Cell.AddTable
            ' A vertical spacing of 3 and a black top border separate it from the fiscal box
            ' above.
            TabellaIntestazione.Spacings.Vertical = 3
            TabellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            '-----------
            'MAKE HEADER
            '-----------
            Me.PDF_Body_Dati_RigheDoc_Header(TabellaIntestazione)

            '-----------------------
            'SEARCH EVERY LINE OF DOC AND MAKE IT
            '-----------------------------------
            Me.PDF_Body_DatiDoc_RigheDoc_Dati(DBData, TabellaIntestazione, TestataFattura, ListaImponibili, Intestatario)

            '-------------
            'MAKE DIVIDER
            '-------------
            Me.PDF_Body_Divider(TabellaIntestazione, TestataFattura)

            '-------------------------------------------
            'RIGA DI CHIUSURA DELLA TABELLA RIGHE
            '-------------------------------------------
            Row = TabellaIntestazione.AddRow()
            ' Closing row: adds the bottom border under all seven columns after the last advance
            ' row, using the same widths as the header.
            Cell = Row.AddCell()
            ' The seven closing cells repeat the column widths 50, 5, 10, 10, 10, 10 and 5. A
            ' change to any column width must be made in every row builder, this one included.
            Cell.Width = New RelativeWidth(50)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim GruppoSeparatore As IGroup = Cell.AddGroup
            Dim Stretcher1 As IStretcher = GruppoSeparatore.AddStretcher
            ' The first cell holds a group with a stretcher of clearance 55. The other six cells
            ' carry no content and draw only right and bottom borders.
            Stretcher1.Clearance = 55

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(5)
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(5)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Column titles for the lines table. Their widths set the seven-cell layout every body row
    ''' must repeat.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        ' Creates the one-row header of the lines table inside a single header cell, so the column
        ' captions repeat on each page the lines span.
        Try
            'DEFINIZIONI STILI DI TESTO
            '---------------------------
            Dim StyleValueBold As New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            ' One background brush shared by all seven caption cells.
            Dim FondoCella8 As New SolidColorBrush(New Color(128, 191, 231))

            '-----------------------------------------------
            'CREA LA TABELLA PER I DATI DELLE RIGHE DI DOC
            '-----------------------------------------------
            'SU OGNI PAGINA CHE PRESUPPONE DI PIU PAGINE.
            '--------------------------------------
            Dim Header As Siberix.Report.Table.IHeader
            Header = TablePrincipale.Header
            ' Repeat on the lines table header makes the column captions appear again on each page
            ' the lines table continues on.
            Header.Repeat = True
            '-----------------------------------------------
            'CREA LA CELLA CHE CHE CONTIENE SOLO LE RIGHE PREVENTIVO
            '-----------------------------------------------
            'SU OGNI PAGINA CHE PRESUPPONE DI PIU PAGINE.
            Dim TablePrev As Siberix.Report.Table.ITable
            ' The header has a single cell, and the seven columns live in the inner TablePrev. Its
            ' spacings are 0, so its borders meet the cell edges.
            Dim Cell As Siberix.Report.Table.ICell = Header.AddCell
            TablePrev = Cell.AddTable()
            TablePrev.Spacings.All = 0
            '----------------------------------------------------------------------------
            Dim Row1 As Siberix.Report.Table.IRow = TablePrev.AddRow
            '-------------------------------------------------------
            Cell = Row1.AddCell
            Cell.Background.Brush = FondoCella8
            ' Caption cells are bottom-aligned with padding 3 and share the background. Only this
            ' first one also draws a left border.
            Cell.Width = New RelativeWidth(50)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Dim TextCell As Siberix.Report.Text.IText = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValueBold
            If Language.ContainsKey("htpdoc_articolo") = True Then
                TextCell.AddContent(Language.Item("htpdoc_articolo"))
            Else
                TextCell.AddContent("articolo")
            End If
            '-------------------------------------------------------
            Cell = Row1.AddCell
            Cell.Background.Brush = FondoCella8
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCell.Style = StyleValueBold
            ' The unit column caption is a fixed literal and is not looked up in Language.
            TextCell.AddContent("um")
            '-------------------------------------------------------
            Cell = Row1.AddCell
            Cell.Background.Brush = FondoCella8
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCell.Style = StyleValueBold
            If Language.ContainsKey("htpdoc_quantita") = True Then
                TextCell.AddContent(Language.Item("htpdoc_quantita"))
            Else
                TextCell.AddContent("quantità")
            End If
            '-------------------------------------------------------
            Cell = Row1.AddCell
            Cell.Background.Brush = FondoCella8
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCell.Style = StyleValueBold
            If Language.ContainsKey("htpdoc_prezzo") = True Then
                TextCell.AddContent(Language.Item("htpdoc_prezzo"))
            Else
                TextCell.AddContent("prezzo")
            End If
            '-------------------------------------------------------
            Cell = Row1.AddCell
            Cell.Background.Brush = FondoCella8
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCell.Style = StyleValueBold
            If Language.ContainsKey("htpdoc_sconti") = True Then
                TextCell.AddContent(Language.Item("htpdoc_sconti"))
            Else
                TextCell.AddContent("sconti")
            End If
            '-------------------------------------------------------
            Cell = Row1.AddCell
            Cell.Background.Brush = FondoCella8
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCell.Style = StyleValueBold
            If Language.ContainsKey("htpdoc_importonetto") = True Then
                TextCell.AddContent(Language.Item("htpdoc_importonetto"))
            Else
                TextCell.AddContent("importo netto")
            End If
            '-------------------------------------------------------
            Cell = Row1.AddCell
            Cell.Background.Brush = FondoCella8
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCell.Style = StyleValueBold
            If Language.ContainsKey("htpdoc_iva") = True Then
                TextCell.AddContent(Language.Item("htpdoc_iva"))
            Else
                TextCell.AddContent("iva")
            End If
            Header.Repeat = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Heading row for a group of lines from one DDT: its number and date in the first cell, then
    ''' six empty cells to keep the borders.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ChiaveDDT As Integer)
        Try
            'PRENDO ANAGRAFICA VECCHIO DDT
            Dim DDTVENTE As New PWKernel.FunzioniDDTVendita(Login)
            ' Starts as Nothing. RecuperaTestataDDTVendita supplies the header, and its Chiave
            ' then decides whether the heading prints.
            Dim TestataDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita = Nothing
            ' Reads on DBData. The helper above is created anew on each call, which is once per
            ' DDT change in the lines loop.
            TestataDDT = DDTVENTE.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
            ' If the key has no DDT header, the method throws before any row is added, so no
            ' heading prints; the lines under it still print.
            If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")
            '-----------------
            'SEPARATORE DDT BOLD
            '-----------------
            Dim StyleBoldIt = New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Italic), Brushes.Black)
            ' DDT headings are bold italic. The reference heading style below has the same name
            ' but stays italic only.
            StyleBoldIt.Font.Bold = True
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            ' First cell of width 50 with left and right borders. A top padding of 8 sets the
            ' heading off from the line above.
            Cell.Width = New RelativeWidth(50)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Top = 8
            Cell.Paddings.Bottom = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Dim TextCell As Siberix.Report.Text.IText = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleBoldIt
            Dim DescDDT As String = ""
            ' The caption key differs from the reference heading's htpdoc_riferimenti, and each
            ' falls back to its own Italian text.
            If Language.ContainsKey("htpdoc_riferimentiddt") = True Then
                DescDDT = Language.Item("htpdoc_riferimentiddt")
            Else
                DescDDT = "Nostra DDT"
            End If
            DescDDT = DescDDT & ": "
            ' Example: NumeroDDT 42 and DataDDT 20190305 with the Italian fallbacks give "Nostra
            ' DDT:  42 Del 05/03/2019". The colon-space followed by the space before the number
            ' makes two spaces.
            DescDDT = DescDDT & " " & TestataDDT.NumeroDDT & " "
            If Language.ContainsKey("htpdoc_del") = True Then
                DescDDT = DescDDT & Language.Item("htpdoc_del")
            Else
                DescDDT = DescDDT & "Del"
            End If
            ' DataDDT has no IsDate test here, unlike the invoice date. It must be a valid
            ' yyyyMMdd value, or the exception ends this heading and is logged.
            DescDDT = DescDDT & " " & Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            ' Added only after the whole text is built. A date parse failure therefore leaves the
            ' first cell empty, and the other six cells of this row are never added.
            TextCell.AddContent(DescDDT)

            '-------------------
            '--------------
            Cell = Row.AddCell
            ' The six remaining cells repeat the widths 5, 10, 10, 10, 10 and 5 with right borders
            ' only, so the column lines run unbroken through the heading.
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCell.Style = StyleBoldIt
            TextCell.AddContent(" ")
            '--------------------
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleBoldIt
            ' Empty text here, against a single space in the unit cell. Both leave the cell blank
            ' on the page.
            TextCell.AddContent("")
            '---------------------
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleBoldIt
            TextCell.AddContent("")

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleBoldIt
            TextCell.AddContent("")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleBoldIt
            TextCell.AddContent("")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleBoldIt
            TextCell.AddContent("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Heading row for a change in line references. The text and its optional date go in the first
    ''' cell, then six empty cells.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try

            '-----------------
            'SEPARATORE RIFERIMENTI
            '-----------------
            Dim StyleBoldIt = New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Italic), Brushes.Black)
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            Cell.Width = New RelativeWidth(50)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Top = 8
            Cell.Paddings.Bottom = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Dim TextCell As Siberix.Report.Text.IText = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleBoldIt
            ' DescDDT here holds the reference text. The name matches the DDT heading builder's
            ' variable, but nothing is carried over between them.
            Dim DescDDT As String = ""
            If Language.ContainsKey("htpdoc_riferimenti") = True Then
                DescDDT = Language.Item("htpdoc_riferimenti")
            Else
                DescDDT = "Riferimenti"
            End If
            DescDDT = DescDDT & ": "
            ' With blank Riferimenti, the heading is only the caption and ": ", and the date is
            ' not checked even when one is set.
            If (RigaFattura.Riferimenti & "").Trim <> "" Then
                DescDDT = DescDDT & RigaFattura.Riferimenti
                ' Example: "ORD 7" dated 20190305 gives "Riferimenti: ORD 7  del 05/03/2019". It
                ' has two spaces because this space is followed by the leading space of " del ".
                DescDDT = DescDDT & " "
                ' A date that IsDate rejects leaves the text ending in the reference and one
                ' space.
                If Me.Utility.IsDate(RigaFattura.DataRiferimenti) = True Then
                    ' The word " del " is a fixed literal here, while the DDT heading takes it
                    ' from the dictionary key htpdoc_del.
                    DescDDT = DescDDT & " del " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                End If
            End If

            ' Added once the text is complete. If ParseExact throws above, this step and the
            ' remaining cells of the row are skipped.
            TextCell.AddContent(DescDDT)
            '-----------------
            '--------------
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCell.Style = StyleBoldIt
            TextCell.AddContent(" ")
            '--------------------
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleBoldIt
            TextCell.AddContent("")
            '---------------------
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleBoldIt
            TextCell.AddContent("")

            '---------------------
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleBoldIt
            TextCell.AddContent("")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleBoldIt
            TextCell.AddContent("")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StyleBoldIt
            TextCell.AddContent("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the body rows of the lines table in a fixed order: header notes; then, for each
    ''' line, any DDT heading, any reference heading, the line itself and its notes; then bottom
    ''' notes and advance rows. It also fills ElencoImponibili, the VAT table the totals builder
    ''' reads.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            '------------------------------------------------
            'DEFINIZIONI STILI DI TESTO
            'DEFINIZIONI FORMATTO DEL FONT PER IL DOCUMENTO
            'DEFINISCO LE RIGHE DI DETTAGLIO DEL DOCUMENTO
            '------------------------------------------------
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            '-----------------------
            'Creo lo stile per i valori delle righe
            '-------------------------------------
            Dim StyleValue = New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
            '-----------------------
            'Creo le righe note se esistono su fattura
            '-------------------------------------
            Dim Note As System.Collections.ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Formattata, PWKernel.FunzioniCommenti.NoteDaRecuperare.Tutte)
            ' The notes are loaded once, formatted and with all kinds requested, then filtered
            ' here by their POSIZIONE and FATTURA fields.
            For Each Nota As PWKernel.FunzioniCommenti.Nota In Note
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" Then
                    ' Header notes print only when POSIZIONE, trimmed, is exactly "TESTATA" (case
                    ' matters) and FATTURA is "true" in any case. The same list is scanned again
                    ' after the lines for "FONDO".
                    If (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                        ' A header note row keeps all seven column cells so the vertical lines run
                        ' through it. Only the first cell holds text.
                        Dim Row As Siberix.Report.Table.IRow = Table.AddRow
                        Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                        Cell.Width = New RelativeWidth(50)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                        Dim TextCell As Siberix.Report.Text.IText = Cell.AddText
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextCell.Style = StyleValue
                        TextCell.AddContent(Nota.Nota)

                        '-------------------
                        '--------------
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(5)
                        '--------------------
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        '---------------------
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)

                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Width = New RelativeWidth(10)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        '---------------------------
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Width = New RelativeWidth(5)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                    End If
                End If
            Next
            '--------------------------
            'Aggiunge le righe documento
            '--------------------------
            Dim NumeroDDT As String = ""
            ' Starting at "" and 0, a first line with blank Riferimenti and a zero date gets no
            ' reference heading, while a first line with "ORD 7" gets one.
            Dim RifMastro As String = ""
            Dim DataRifMastro As Integer = 0
            ' Lines are printed in the order this call returns them, and the DDT and reference
            ' headings depend on that order.
            Dim RigheDoc As System.Collections.ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, 0, "", "")

            ' Each line can add up to four kinds of rows, in this order: DDT heading, reference
            ' heading, the line itself, then its notes.
            For Each RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura In RigheDoc
                '-----------------
                'SEPARATORE DDT BOLD
                '-----------------
                If NumeroDDT <> RigaFattura.ChiaveDDT.ToString Then
                    ' NumeroDDT is updated even for keys of 0 or less. Leaving a DDT for lines
                    ' without one and then returning prints the heading again. Example: keys 5, 0,
                    ' 5 print the heading for 5 twice.
                    NumeroDDT = RigaFattura.ChiaveDDT.ToString()
                    ' ChiaveDDT is turned into text and parsed back. The comparison above is
                    ' therefore a string comparison, and this test a numeric one on the same
                    ' value.
                    If Integer.Parse(NumeroDDT) > 0 Then
                        Me.PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(DBData, Table, CInt(NumeroDDT))
                    End If
                End If
                '-----------------
                'SEPARATORE RIFERIMENTI
                '-----------------
                If RigaFattura.Riferimenti <> RifMastro OrElse RigaFattura.DataRiferimenti <> DataRifMastro Then
                    ' Visual Basic's string <> treats Nothing and "" as equal, so a change between
                    ' the two triggers no heading. A change in DataRiferimenti alone does trigger
                    ' one, and with blank Riferimenti it prints only the caption.
                    Me.PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(Table, RigaFattura)
                End If
                ' Updated on every row, not only when a heading prints, so the test above always
                ' compares with the row just before.
                RifMastro = RigaFattura.Riferimenti
                DataRifMastro = RigaFattura.DataRiferimenti

                '-----------------
                'RIGA DOCUMENTO
                '-----------------
                Dim Row As Siberix.Report.Table.IRow = Table.AddRow
                ' First cell of the line: width 50, left and right borders, top padding 5 and
                ' bottom alignment, the same settings as the other six cells of the row.
                Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                Dim TextCell As Siberix.Report.Text.IText = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextCell.Style = StyleValue
                ' Articolo and type 2 print the code and the description, while types 3, Commento
                ' and RigaGenerica print the description alone. Any other type leaves the cell
                ' empty.
                Select Case RigaFattura.TipoRiga
                    ' For articles the line text is "code - description". The leading "" & turns a
                    ' Nothing code into an empty string.
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo, 2
                        TextCell.AddContent("" & RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto)
                    Case 3, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaGenerica
                        TextCell.AddContent(RigaFattura.DescrizioneProdotto)
                End Select
                '-------------------
                '--------------
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(5)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                ' The unit of measure prints only for Articolo and RigaGenerica. The quantity,
                ' price, discount, amount and VAT cells below are left empty only for Commento
                ' rows.
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaGenerica Then
                    TextCell = Cell.AddText
                    TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    TextCell.Style = StyleValue
                    ' The unit of measure is centered, like its column caption.
                    TextCell.AddContent(RigaFattura.UnitaMisura)
                End If
                '--------------------
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    TextCell = Cell.AddText
                    TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    TextCell.Style = StyleValue
                    ' The quantity uses two decimals, with the current culture's group and decimal
                    ' separators, for every row type except Commento.
                    TextCell.AddContent(RigaFattura.Quantita.ToString("N2"))
                End If
                '---------------------
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TextCell = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TextCell.Style = StyleValue
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    ' The price shows five decimals, against two for the quantity and two for the
                    ' rounded amount.
                    TextCell.AddContent(RigaFattura.Prezzo.ToString("N5"))
                End If
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TextCell = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TextCell.Style = StyleValue
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    ' Only non-zero discounts are listed, joined with commas, each in "N" format
                    ' with the current culture's decimals. Example: 10 and 5 give "10.00%,5.00%".
                    ' A zero first discount with a second of 5 gives "5.00%". Under a
                    ' decimal-comma culture the joining comma and the decimal comma look alike, as
                    ' in "10,00%,5,00%".
                    Dim Sconti As String = ""
                    If RigaFattura.Sconto1 <> 0 Then
                        Sconti = Sconti & RigaFattura.Sconto1.ToString("N") & "%"
                    End If
                    If RigaFattura.Sconto2 <> 0 Then
                        Sconti = Sconti & If(Sconti = "", "", ",") & RigaFattura.Sconto2.ToString("N") & "%"
                    End If
                    If RigaFattura.Sconto3 <> 0 Then
                        Sconti = Sconti & If(Sconti = "", "", ",") & RigaFattura.Sconto3.ToString("N") & "%"
                    End If
                    TextCell.AddContent(Sconti)
                End If
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(10)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TextCell = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TextCell.Style = StyleValue
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    ' Uses the same two-decimal rounding as the VAT accumulation below. The
                    ' printed line amounts of one code therefore add up to that code's taxable
                    ' amount in the summary.
                    TextCell.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N"))
                End If

                '-------------
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TextCell = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
                TextCell.Style = StyleValue
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    ' The VAT code printed here is the same key under which the line's amount is
                    ' accumulated just below.
                    TextCell.AddContent(RigaFattura.CodiceIva)
                End If
                '------------------------------------------------
                '-------------
                'CONSIDERO IMPONIBILI PER FATTURA
                '-------------------------
                If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) Then
                    ' CDec unboxes the stored value. The Hashtable holds Decimals, so each update
                    ' replaces the entry with the new sum.
                    Dim Imponibile As Decimal = CDec(ElencoImponibili.Item(RigaFattura.CodiceIva))
                    ' Each line's VaTot is rounded to two decimals before it is added, using
                    ' Math.Round's default to-even mode, not the away-from-zero mode used for the
                    ' tax. Example: two lines of 10.004 under one code sum to 20.00, not 20.01.
                    ' Every row type reaches this point, comment rows included, keyed by whatever
                    ' CodiceIva they carry.
                    Imponibile = Imponibile + Math.Round(RigaFattura.VaTot, 2)
                    ElencoImponibili.Item(RigaFattura.CodiceIva) = Imponibile
                Else
                    Dim Imponibile As Decimal = New Decimal
                    Imponibile = Math.Round(RigaFattura.VaTot, 2)
                    ' The first line for a code creates the entry. Example: lines of 100.00 and
                    ' 23.45 under code A leave the entry at 123.45.
                    ElencoImponibili.Add(RigaFattura.CodiceIva, Imponibile)
                End If


                '  --------------------------------------- RIGA DETTAGLIATA PER LE NOTE
                Me.PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(DBData, Table, RigaFattura)


            Next
            ' Tracks the first bottom note across the loop. It becomes false only when a bottom
            ' note is actually printed.
            Dim PrimaNotaFondo As Boolean = True
            For Each Nota As PWKernel.FunzioniCommenti.Nota In Note
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" Then
                    If (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                        Dim Row As Siberix.Report.Table.IRow = Table.AddRow
                        Row.KeepSolid = True
                        Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                        Cell.Width = New RelativeWidth(50)
                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        ' The first bottom note gets a top padding of 50 to set the notes apart
                        ' from the last line. Later notes use 3.
                        If PrimaNotaFondo Then
                            ' Example: three bottom notes get top paddings of 50, 3 and 3.
                            Cell.Paddings.Top = 50
                            Cell.Paddings.Bottom = 3
                            PrimaNotaFondo = False
                        Else
                            Cell.Paddings.Vertical = 3
                        End If

                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                        Dim TextCell As Siberix.Report.Text.IText = Cell.AddText
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextCell.Style = StyleValue
                        TextCell.AddContent(Nota.Nota)
                        '-------------------
                        '--------------
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(5)
                        '--------------------
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        '---------------------
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)

                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)

                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Width = New RelativeWidth(10)

                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Width = New RelativeWidth(5)
                    End If
                End If
            Next
            '---------------------------------------
            'cerco gli acconti già pagati....
            '---------------------------------------
            Dim SQL As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
            ' The ? is a positional ODBC marker. The parameter name plays no part in binding, so
            ' only the order of the AddWithValue calls matters.
            Dim cmd = New Odbc.OdbcCommand(SQL, DBData)
            cmd.Parameters.AddWithValue("CHIAVEFATTURA", TestataFattura.Chiave)
            Dim da = New Odbc.OdbcDataAdapter(cmd)
            Dim tb As New DataTable
            ' Fill reads every advance row for the invoice into tb. The connection is already open
            ' and stays open.
            da.Fill(tb)
            ' The query has no ORDER BY, so advance rows print in the order the database returns
            ' them. With no advances, no rows are added.
            For Each riga In tb.Rows
                Dim Row As Siberix.Report.Table.IRow = Table.AddRow
                ' Advance rows keep all seven cells, like every other body row.
                Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                Dim TextCell As Siberix.Report.Text.IText = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' The caption is a fixed Italian literal. DATA must parse as yyyyMMdd, or the
                ' exception ends this method in its catch and any later advances are not printed.
                TextCell.Style = StyleValue
                ' The advance is shown here but not deducted. The deduction reaches only the
                ' computed instalments in the totals section.
                TextCell.AddContent("Già pagato con acconto in data " & Date.ParseExact(riga("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(riga("VALORE")).ToString("N"))
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(5)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(5)
            Next


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row per printable note of the given line, indented by a left padding of 8, with the
    ''' same seven cells as the line.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            'SE CI SONO NOTE NELLA RIGA LE AGGIUNGO
            '------------------------------------------
            Dim StyleValue = New Siberix.Report.Text.Style(New Font("Arial", 7, FontStyle.Italic), Brushes.Black)

            ' ListaNote arrives with the line from RecuperaRigheFatturaVendita, so this method
            ' runs no query of its own.
            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' Row notes print only when RIPORTASUFATTURA is "true" in any case and TIPONOTA is
                ' not SOTTOCORPO. In that test the leading "0" turns an empty TIPONOTA into "0"
                ' and keeps a numeric code's value when the string is compared as a number, so "3"
                ' becomes "03".
                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" Then
                    'SE NON È SOTTOCORPO
                    If ("0" & Nota.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.SOTTOCORPO Then
                        '---------------
                        'CREARE UNA RIGA CON COMMENTO
                        '---------------
                        Dim Row As Siberix.Report.Table.IRow = Table.AddRow
                        ' Each printed note gets its own row of seven cells, and only the first
                        ' cell holds text.
                        Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                        Cell.Width = New RelativeWidth(50)
                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Right = 3
                        Cell.Paddings.Left = 8
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                        Dim TextCell As Siberix.Report.Text.IText = Cell.AddText
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextCell.Style = StyleValue
                        ' AddRichContent, unlike the header and bottom notes, so row-note text is
                        ' read as rich markup rather than printed literally.
                        TextCell.AddRichContent(Nota.Nota)
                        '--------------------
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(5)
                        '---------------------
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        '-----------------------------
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        '-------------------------------
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        '----------------
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(5)

                    End If
                End If
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one indented customs tariff row under an article line, for holders whose nation is not
    ''' 82. The reference's tariff wins when the reference has a positive key and a non-blank
    ''' tariff; otherwise the product's tariff is used. With neither, no row is added.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_TariffaDogonale(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable,
ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi,
ByVal Prodotto As PWKernel.FunzioniProdotti.Prodotto, ByVal Referenza As PWKernel.FunzioniProdotti.ReferenzaProdotto)
        Try
            ' Nation 82 is the same code that selects the Italian labels and the footer notice.
            ' For any other nation, article lines qualify.
            If Intestatario.Nazione <> 82 AndAlso RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then
                Dim StyleValue = New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
                ' Example: a reference with key 7 and tariff X1 prints "customs tariff: X1". A
                ' reference with key 0 falls back to the product, printed as "customs tariff "
                ' with no colon.
                If Referenza.Chiave > 0 AndAlso ("" & Referenza.TariffaDoganale).Trim <> "" Then
                    Dim Row As Siberix.Report.Table.IRow = Table.AddRow
                    Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                    Cell.Width = New RelativeWidth(50)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Right = 3
                    ' A left padding of 10 indents the tariff slightly more than row notes, which
                    ' use 8.
                    Cell.Paddings.Left = 10
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                    Dim TextCell As Siberix.Report.Text.IText = Cell.AddText
                    TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextCell.Style = StyleValue
                    ' The caption is fixed English text and is not taken from Language.
                    TextCell.AddContent("customs tariff: " & Referenza.TariffaDoganale)
                    '--------------------
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(5)
                    '---------------------
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)
                    '-----------------------------
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)
                    '-------------------------------
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)
                    '----------------
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(5)
                Else
                    ' Also reached when the reference has a positive key but a blank tariff. The
                    ' product's tariff is then used if it is set.
                    If ("" & Prodotto.TariffaDoganale).Trim <> "" Then
                        Dim Row As Siberix.Report.Table.IRow = Table.AddRow
                        Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                        Cell.Width = New RelativeWidth(50)
                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Right = 3
                        Cell.Paddings.Left = 10
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                        Dim TextCell As Siberix.Report.Text.IText = Cell.AddText
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextCell.Style = StyleValue
                        TextCell.AddContent("customs tariff " & Prodotto.TariffaDoganale)
                        '--------------------
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(5)
                        '---------------------
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        '-----------------------------
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        '-------------------------------
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        '----------------
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(5)
                    End If

                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Defines the lines table's divider: one cell with a top border and the continuation text,
    ''' which separates the pages of the lines.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim StyleValue = New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
            '--------------------------------------------------
            'CREA LA LINEA DI SEPARAZIONE TRA LE PAGINE DELLE RIGHE
            '-------------------------------------------------
            Dim divider1 As Siberix.Report.Table.IDivider
            divider1 = TablePrincipale.Divider
            '--------------------------------------
            'INNER É PER STAMPARE SU OGNI PAGINA IL SEPARATORE
            '-------------
            divider1.Inner = True
            ' The divider holds one cell containing an inner table with zero spacing and padding,
            ' so its top border spans the full width.
            Dim DCell As Siberix.Report.Table.ICell = divider1.AddCell
            Dim DTable As Siberix.Report.Table.ITable = DCell.AddTable
            DTable.Spacings.All = 0
            DTable.Paddings.All = 0
            Dim DRow1 = DTable.AddRow()
            Dim DCell1 = DRow1.AddCell
            ' Only a top border is drawn, giving a rule above the continuation text.
            DCell1.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            DCell1.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Dim DText = DCell1.AddText
            DText.Style = StyleValue
            DText.Alignment = Siberix.Report.TextAlignment.Center
            ' This text is a fixed literal, not taken from Language, so it prints the same in both
            ' languages.
            DText.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
            Dim Testata As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            Testata.Chiave = -1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Passes straight through to the total section with the accumulated VAT table.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim StyleValueBold As New Siberix.Report.Text.Style(New Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim StyleValue As New Siberix.Report.Text.Style(New Font("Arial", 9), Brushes.Black)

            ' The table arrives by reference and is passed on unchanged. The totals row is added
            ' to the outer body table, after the header-and-lines row.
            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The VAT summary, deadlines and total sit in one row appended to the outer table after the
    ''' lines. Rates are read through GetCodeValue on DBData for each code.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim StyleValueBold As New Siberix.Report.Text.Style(New Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            ' Sizes: 4 point for the captions, 8 point for the VAT rows and the total amount, 6
            ' point for the deadlines and 9 bold for the total caption.
            Dim StyleValue As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
            Dim StyleValue2 As New Siberix.Report.Text.Style(New Font("Arial", 4), Brushes.Black)
            Dim StyleValue3 As New Siberix.Report.Text.Style(New Font("Arial", 6), Brushes.Black)


            ' This single row, fixed at height 50, holds four cells that must add up to 100: VAT
            ' summary 45, deadlines 30, total label 10, total amount 15.
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            ' The row height is fixed at 50, whatever the number of VAT or deadline rows added to
            ' its cells.
            Row.Height = New FixedHeight(50)
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            Cell.Width = New RelativeWidth(45)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            ' Inner VAT table: a caption row of iva 50, imponibile 25 and imposta 25, then one row
            ' per code.
            Dim TableImposte As Siberix.Report.Table.ITable = Cell.AddTable
            Dim Row1 = TableImposte.AddRow
            Dim Cell11 = Row1.AddCell
            Cell11.Paddings.Vertical = 1
            Cell11.Paddings.Horizontal = 1
            Cell11.Width = New RelativeWidth(50)
            Dim TextCell = Cell11.AddText
            TextCell.Style = StyleValue2
            If Language.ContainsKey("htpdoc_iva") = True Then
                TextCell.AddContent(Language.Item("htpdoc_iva"))
            Else
                TextCell.AddContent("iva")
            End If
            Cell11 = Row1.AddCell
            Cell11.Paddings.Vertical = 1
            Cell11.Paddings.Horizontal = 1
            Cell11.Width = New RelativeWidth(25)
            TextCell = Cell11.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCell.Style = StyleValue2
            If Language.ContainsKey("htpdoc_imponibile") = True Then
                TextCell.AddContent(Language.Item("htpdoc_imponibile"))
            Else
                TextCell.AddContent("imponibile")
            End If
            Cell11 = Row1.AddCell
            Cell11.Paddings.Vertical = 1
            Cell11.Paddings.Horizontal = 1
            Cell11.Width = New RelativeWidth(25)
            TextCell = Cell11.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCell.Style = StyleValue2
            If Language.ContainsKey("htpdoc_imposta") = True Then
                TextCell.AddContent(Language.Item("htpdoc_imposta"))
            Else
                TextCell.AddContent("imposta")
            End If
            '----------------------------
            'RIGHE IMPOSTE TABELLA PDF
            '----------------------------
            Dim TotaleImpostaLordo As Decimal = 0
            ' An empty table adds no rows and leaves the tax at 0, so the printed total equals the
            ' header Totale.
            If ElencoImponibili IsNot Nothing Then
                ' Hashtable enumeration does not follow insertion order, so the VAT rows can
                ' appear in any order.
                For Each Elemento In ElencoImponibili
                    ' A blank VAT code gets no summary row and adds no tax, although its line
                    ' amounts were accumulated under that key.
                    If ("" & Elemento.key.ToString).Trim <> "" Then
                        Row1 = TableImposte.AddRow
                        Cell11 = Row1.AddCell
                        Cell11.Paddings.Vertical = 1
                        Cell11.Paddings.Horizontal = 1
                        Cell11.Width = New RelativeWidth(50)
                        TextCell = Cell11.AddText()
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextCell.Style = StyleValue
                        ' When DESCRIZIONEAGGIUNTIVA is present, rich content is used so that
                        ' "<br>" becomes a line break between it and DESCRIZIONE. Otherwise the
                        ' code and DESCRIZIONE go on one plain line.
                        Dim Descrizione As String = "" & Me.Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True) & ""
                        ' Example: code X with DESCRIZIONEAGGIUNTIVA "extra" and DESCRIZIONE
                        ' "rate" prints "X - extra" with "rate" on the next line. Without the
                        ' extra text, it prints "X - rate".
                        If (Descrizione & "").Trim <> "" Then
                            TextCell.AddRichContent(Elemento.key.ToString & " - " & Descrizione & "<br>" & Me.Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "DESCRIZIONE", True).ToString)
                        Else
                            TextCell.AddContent(Elemento.key.ToString & " - " & Me.Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "DESCRIZIONE", True).ToString)
                        End If

                        Dim Imponibile As Decimal = CDec(Elemento.value)
                        ' ALIQUOTA is treated as a percentage, because the next line divides the
                        ' taxable amount by 100 before multiplying.
                        Dim Aliquota As Decimal = CDec(Me.Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "ALIQUOTA", True))
                        ' Tax is computed once per VAT code on the summed taxable amount, not per
                        ' line, and rounded half away from zero. Example: 123.45 at 22 gives
                        ' 27.159, shown as 27.16. Also 0.50 at 25 gives 0.125, shown as 0.13,
                        ' where the default to-even rounding would give 0.12.
                        Dim Imposta As Decimal = Math.Round(((Imponibile / 100) * Aliquota), 2, MidpointRounding.AwayFromZero)

                        ' TotaleImpostaLordo is the sum of the per-code rounded taxes. It feeds
                        ' both the computed instalments and the printed total, so any change to
                        ' the rounding above changes both.
                        TotaleImpostaLordo += Imposta
                        '----------------
                        Cell11 = Row1.AddCell
                        Cell11.Paddings.Vertical = 1
                        Cell11.Paddings.Horizontal = 1
                        Cell11.Width = New RelativeWidth(25)
                        TextCell = Cell11.AddText
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        TextCell.Style = StyleValue
                        ' Both amounts use the "N" format, so the decimals shown follow the
                        ' current culture.
                        TextCell.AddContent(Imponibile.ToString("N"))
                        '----------
                        Cell11 = Row1.AddCell
                        Cell11.Paddings.Vertical = 1
                        Cell11.Paddings.Horizontal = 1
                        Cell11.Width = New RelativeWidth(25)
                        TextCell = Cell11.AddText
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        TextCell.Style = StyleValue
                        TextCell.AddContent(Imposta.ToString("N"))
                    End If
                Next
            End If
            '-----------------------------
            'CONSIDERO NOTE ESENZIONE IVA
            '-----------------------------
            Dim NoteEsenzione As PWKernel.FunzioniElementi.DichiarazioneEsenzione = Nothing
            ' A positive EsenzioneIva is a declaration key to load. The value -1 loads nothing, so
            ' no exemption note prints for it.
            If TestataFattura.EsenzioneIva > 0 Then
                ' Reads the declaration on DBData. Its Nota then prints as one row under the VAT
                ' rows.
                NoteEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            ElseIf TestataFattura.EsenzioneIva = -1 Then
                'In caso EsenzioneIva = -1 è presunta esenzione
            End If
            ' The exemption note prints only when a declaration was loaded with a positive Codice.
            If NoteEsenzione.Codice > 0 Then
                ' The note row has one cell of width 100, unlike the three-column VAT rows above
                ' it.
                Row1 = TableImposte.AddRow
                Cell11 = Row1.AddCell
                Cell11.Paddings.Vertical = 1
                Cell11.Paddings.Horizontal = 1
                Cell11.Width = New RelativeWidth(100)
                TextCell = Cell11.AddText()
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextCell.Style = StyleValue
                ' Printed with AddContent, so the note text appears literally.
                TextCell.AddContent(NoteEsenzione.Nota)
            End If
            '----------------------------------------------------------------------------------------
            'CELLA SCADENZE
            '----------------------------------------------------------------------------------------
            Cell = Row.AddCell
            ' Deadlines cell of width 30 with top, left and bottom borders. Its right edge is the
            ' total caption cell's left border.
            Cell.Width = New RelativeWidth(30)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim TableScadenze As Siberix.Report.Table.ITable = Cell.AddTable
            Dim RowScadenze = TableScadenze.AddRow

            ' The caption row has one full-width cell. Every deadline row after it has two cells
            ' of 50.
            Dim CellScadenze = RowScadenze.AddCell
            CellScadenze.Paddings.Vertical = 1
            CellScadenze.Paddings.Horizontal = 1
            CellScadenze.Width = New RelativeWidth(100)
            TextCell = CellScadenze.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCell.Style = StyleValue2
            If Language.ContainsKey("htpdoc_scadenze") = True Then
                TextCell.AddContent(Language.Item("htpdoc_scadenze"))
            Else
                TextCell.AddContent("scadenze")
            End If

            ' Used only in the computed-instalment branch below.
            Dim Scadenze As PWKernel.FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)
            Dim I As Integer = 1
            ' GeneraStampa already rejects keys of 0 or less, so on that path this block always
            ' runs.
            If TestataFattura.Chiave > 0 Then
                ' Summing in SQL gives one value for all advances of the invoice. It is subtracted
                ' below only when instalments are computed.
                Dim SQL As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
                Dim cmd = New Odbc.OdbcCommand(SQL, DBData)
                cmd.Parameters.AddWithValue("CHIAVEFATTURA", TestataFattura.Chiave)
                ' ExecuteScalar returns the first column of the first row, here the single SUM
                ' value.
                Dim oValueAcc As Object = cmd.ExecuteScalar
                Dim ValueAcc As Decimal = New Decimal
                ' SUM over no rows returns NULL, which arrives as DBNull, so ValueAcc stays 0 when
                ' the invoice has no advances.
                If oValueAcc IsNot DBNull.Value Then
                    ValueAcc = CDec(oValueAcc)
                End If
                ' Stored deadlines take precedence over computed ones. When this list has any
                ' element, CalcoloScadenze is not called.
                Dim ElencoScadFatt As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                ' At most six deadlines print, in three rows of two columns. The left column holds
                ' items 0, 1 and 2 and the right column items 3, 4 and 5, so the order reads down
                ' and then across. Example: four deadlines give rows (0, 3), (1, blank), (2,
                ' blank). A seventh or later deadline is not printed.
                If ElencoScadFatt IsNot Nothing AndAlso ElencoScadFatt.Count > 0 Then
                    ' Always true inside the Count > 0 branch. The count tests that follow only
                    ' decide how many rows and right-hand cells carry values.
                    If ElencoScadFatt.Count >= 1 Then
                        ' Row for items 0 and 3.
                        RowScadenze = TableScadenze.AddRow
                        CellScadenze = RowScadenze.AddCell
                        CellScadenze.Paddings.Vertical = 1
                        CellScadenze.Paddings.Horizontal = 1
                        CellScadenze.Width = New RelativeWidth(50)
                        TextCell = CellScadenze.AddText
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextCell.Style = StyleValue3
                        Dim mVenTesSca As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ElencoScadFatt.Item(0)
                        ' Each entry reads date, three spaces, amount. Example: DataScadenza
                        ' 20190430 and Importo 610 give "30/04/2019   610.00" under a culture
                        ' using "/" and ".". DataScadenza must parse as yyyyMMdd; otherwise the
                        ' catch ends the method here and the total cells are never added.
                        TextCell.AddContent(Date.ParseExact(mVenTesSca.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & mVenTesSca.Importo.ToString("N"))
                        ' A fourth deadline fills the right cell of this first row.
                        If ElencoScadFatt.Count >= 4 Then
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New RelativeWidth(50)
                            TextCell = CellScadenze.AddText
                            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextCell.Style = StyleValue3
                            mVenTesSca = ElencoScadFatt.Item(3)
                            TextCell.AddContent(Date.ParseExact(mVenTesSca.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & mVenTesSca.Importo.ToString("N"))
                        Else
                            ' The blank cell keeps every deadline row at two 50% cells, so both
                            ' columns stay aligned.
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New RelativeWidth(50)
                            TextCell = CellScadenze.AddText
                            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextCell.Style = StyleValue3
                            TextCell.AddContent(" ")
                        End If
                    End If
                    ' Row for items 1 and 4, present only when there are at least two deadlines.
                    If ElencoScadFatt.Count >= 2 Then
                        RowScadenze = TableScadenze.AddRow
                        CellScadenze = RowScadenze.AddCell
                        CellScadenze.Paddings.Vertical = 1
                        CellScadenze.Paddings.Horizontal = 1
                        CellScadenze.Width = New RelativeWidth(50)
                        TextCell = CellScadenze.AddText
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextCell.Style = StyleValue3
                        Dim mVenTesSca = ElencoScadFatt.Item(1)
                        Dim mVenTesSca2 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = mVenTesSca
                        TextCell.AddContent(Date.ParseExact(mVenTesSca2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & mVenTesSca2.Importo.ToString("N"))
                        If ElencoScadFatt.Count >= 5 Then
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New RelativeWidth(50)
                            TextCell = CellScadenze.AddText
                            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextCell.Style = StyleValue3
                            mVenTesSca2 = ElencoScadFatt.Item(4)
                            TextCell.AddContent(Date.ParseExact(mVenTesSca2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & mVenTesSca2.Importo.ToString("N"))
                        Else
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New RelativeWidth(50)
                            TextCell = CellScadenze.AddText
                            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextCell.Style = StyleValue3
                            TextCell.AddContent(" ")
                        End If
                    End If
                    ' Row for items 2 and 5, present only when there are at least three deadlines.
                    If ElencoScadFatt.Count >= 3 Then
                        RowScadenze = TableScadenze.AddRow
                        CellScadenze = RowScadenze.AddCell
                        CellScadenze.Paddings.Vertical = 1
                        CellScadenze.Paddings.Horizontal = 1
                        CellScadenze.Width = New RelativeWidth(50)
                        TextCell = CellScadenze.AddText
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextCell.Style = StyleValue3
                        Dim mVenTesSca = ElencoScadFatt.Item(2)
                        Dim mVenTesSca2 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = mVenTesSca
                        TextCell.AddContent(Date.ParseExact(mVenTesSca2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & mVenTesSca2.Importo.ToString("N"))
                        If ElencoScadFatt.Count >= 6 Then
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New RelativeWidth(50)
                            TextCell = CellScadenze.AddText
                            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextCell.Style = StyleValue3
                            mVenTesSca2 = ElencoScadFatt.Item(5)
                            TextCell.AddContent(Date.ParseExact(mVenTesSca2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & mVenTesSca2.Importo.ToString("N"))
                        Else
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New RelativeWidth(50)
                            TextCell = CellScadenze.AddText
                            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextCell.Style = StyleValue3
                            TextCell.AddContent(" ")
                        End If
                    End If

                Else
                    ' Computed instalments are used only when the invoice has no stored deadlines.
                    ' The amount passed is Totale minus the advances already paid, and the tax is
                    ' passed separately. That is why each instalment shown is ValoreRata plus
                    ' ValoreIva.
                    Dim ScadenzeRate As ArrayList = Scadenze.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento,
                                                                         TestataFattura.Totale - ValueAcc, TotaleImpostaLordo, Intestatario.AttributiFinanziari, 0, 0)
                    ' Same three-rows-by-two-columns layout as the stored deadlines above, with
                    ' items 0 to 2 on the left and 3 to 5 on the right.
                    If ScadenzeRate IsNot Nothing AndAlso ScadenzeRate.Count > 0 Then
                        ' Example: three computed instalments fill the left column with items 0 to
                        ' 2 and leave the right cells blank.
                        If ScadenzeRate.Count >= 1 Then
                            RowScadenze = TableScadenze.AddRow
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New RelativeWidth(50)
                            TextCell = CellScadenze.AddText
                            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextCell.Style = StyleValue3
                            Dim mVenTesSca As PWKernel.FunzioniModalitaPagamento.Scadenza = ScadenzeRate.Item(0)
                            ' Example: ValoreRata 400.00 and ValoreIva 88.00 print 488.00 beside
                            ' that instalment's date.
                            TextCell.AddContent(Date.ParseExact(mVenTesSca.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (mVenTesSca.ValoreRata + mVenTesSca.ValoreIva).ToString("N"))
                            If ScadenzeRate.Count >= 4 Then
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New RelativeWidth(50)
                                TextCell = CellScadenze.AddText
                                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextCell.Style = StyleValue3
                                mVenTesSca = ScadenzeRate.Item(3)
                                TextCell.AddContent(Date.ParseExact(mVenTesSca.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (mVenTesSca.ValoreRata + mVenTesSca.ValoreIva).ToString("N"))
                            Else
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New RelativeWidth(50)
                                TextCell = CellScadenze.AddText
                                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextCell.Style = StyleValue3
                                TextCell.AddContent(" ")
                            End If
                        End If
                        If ScadenzeRate.Count >= 2 Then
                            RowScadenze = TableScadenze.AddRow
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New RelativeWidth(50)
                            TextCell = CellScadenze.AddText
                            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextCell.Style = StyleValue3
                            Dim mVenTesSca = ScadenzeRate.Item(1)
                            Dim mVenTesSca2 As PWKernel.FunzioniModalitaPagamento.Scadenza = mVenTesSca
                            TextCell.AddContent(Date.ParseExact(mVenTesSca2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (mVenTesSca2.ValoreRata + mVenTesSca2.ValoreIva).ToString("N"))
                            If ScadenzeRate.Count >= 5 Then
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New RelativeWidth(50)
                                TextCell = CellScadenze.AddText
                                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextCell.Style = StyleValue3
                                mVenTesSca2 = ScadenzeRate.Item(4)
                                TextCell.AddContent(Date.ParseExact(mVenTesSca2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (mVenTesSca2.ValoreRata + mVenTesSca2.ValoreIva).ToString("N"))
                            Else
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New RelativeWidth(50)
                                TextCell = CellScadenze.AddText
                                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextCell.Style = StyleValue3
                                TextCell.AddContent(" ")
                            End If
                        End If
                        If ScadenzeRate.Count >= 3 Then
                            RowScadenze = TableScadenze.AddRow
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New RelativeWidth(50)
                            TextCell = CellScadenze.AddText
                            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextCell.Style = StyleValue3
                            Dim mVenTesSca = ScadenzeRate.Item(2)
                            Dim mVenTesSca2 As PWKernel.FunzioniModalitaPagamento.Scadenza = mVenTesSca
                            TextCell.AddContent(Date.ParseExact(mVenTesSca2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (mVenTesSca2.ValoreRata + mVenTesSca2.ValoreIva).ToString("N"))
                            If ScadenzeRate.Count >= 6 Then
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New RelativeWidth(50)
                                TextCell = CellScadenze.AddText
                                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextCell.Style = StyleValue3
                                mVenTesSca2 = ScadenzeRate.Item(5)
                                TextCell.AddContent(Date.ParseExact(mVenTesSca2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (mVenTesSca2.ValoreRata + mVenTesSca2.ValoreIva).ToString("N"))
                            Else
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New RelativeWidth(50)
                                TextCell = CellScadenze.AddText
                                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextCell.Style = StyleValue3
                                TextCell.AddContent(" ")
                            End If
                        End If
                    End If
                End If
            End If

            ' Same key test as the deadlines block. Both branches add cells of width 10 and 15, so
            ' the row still totals 45 + 30 + 10 + 15 = 100.
            If TestataFattura.Chiave > 0 Then
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(10)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TextCell = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TextCell.Style = StyleValueBold
                ' Looks up the key "totale", without the htpdoc_ prefix the other captions use.
                ' The fallback is the same word in lower case.
                If Language.ContainsKey("totale") = True Then
                    TextCell.AddContent(Language.Item("totale"))
                Else
                    TextCell.AddContent("totale")
                End If
                ' A second AddContent on the same text element appends ": " after the caption.
                TextCell.AddContent(": ")
                ' Amount cell of width 15, centered, whose right border closes the row's box.
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(15)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TextCell = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
                TextCell.Style = StyleValue
                ' The printed total is the header Totale plus the tax summed above, with no
                ' deduction for the advances in dt_fatven_acco. Example: Totale 1000.00 with
                ' 220.00 of tax prints the currency code followed by 1,220.00 under a culture that
                ' groups with commas.
                TextCell.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TotaleImpostaLordo).ToString("N2"))
            Else
                ' When the header key is 0 or less, blank cells with the same widths and borders
                ' keep the row's box closed.
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(10)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TextCell = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TextCell.Style = StyleValueBold
                TextCell.AddContent(" ")
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(15)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TextCell = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
                TextCell.Style = StyleValue
                TextCell.AddContent(" ")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
