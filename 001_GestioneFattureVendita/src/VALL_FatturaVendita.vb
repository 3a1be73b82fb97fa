' Builds the PDF printout of one sales invoice from its database records, using the Siberix report
' library for layout. GeneraStampa is the entry point. It opens the company-data and system ODBC
' connections, loads the invoice header and the customer, has PDF lay out the page, publishes the
' file, and returns the path after passing it through Utility.CryptData. If any step fails it
' returns an empty string. PDF first fills the shared Language field with the label dictionary,
' then adds the page header, the footer and a body made of nested tables. The body holds the
' customer block, the product lines (printed one by one or grouped), notes, advances and a totals
' row with due dates, a VAT summary and the grand total. Every layout method catches and logs its
' own exceptions, so a failure leaves only that part of the page incomplete while the rest is
' still published.
Imports System.Data.Odbc
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Graphics

''' <summary>
''' Holds the login context, the label dictionary, the kernel helper objects and the number-format
''' settings shared by all layout methods; one instance prints one invoice per GeneraStampa call.
''' </summary>
Public Class VALL_FatturaVendita

    ''' <summary>
    ''' Login context given to the constructor; it supplies both connection strings, the user name
    ''' used for logging and the language used when picking component descriptions.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from Login; it provides dictionary loading, code-to-description lookups, date
    ''' checks, path creation, the final CryptData step and error logging.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label dictionary set by PDF before any other layout method runs; those methods index it
    ''' directly, so a missing key throws KeyNotFoundException, which that method's Catch then logs.
    ''' Only some labels are read through ContainsKey with a fallback.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Location handed to Utility.GetDictionary as its second argument when PDF loads the "it" or
    ''' "en" labels.
    ''' </summary>
    Dim IndirizzoDictionary As String
    ''' <summary>
    ''' Each kernel helper below is created once in the constructor with the same Login, and each
    ''' receives the connection it should use as an argument on every call.
    ''' </summary>
    Dim FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Dim FunzioniElementi As PWKernel.FunzioniElementi
    Dim FunzioniProdotti As PWKernel.FunzioniProdotti
    Dim FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
    Dim FunzioniModalitaPagamento As PWKernel.FunzioniModalitaPagamento
    Dim FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Dim FunzioniScadenziari As PWKernel.FunzioniScadenziari
    Dim FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    ''' <summary>
    ''' Font family used by every text style in the class; only the size and boldness vary between
    ''' styles.
    ''' </summary>
    Dim Carattere As String = "Verdana"
    ''' <summary>
    ''' The three counts below become .NET "N" format strings such as "N2". NumeroDecimaliValori is
    ''' used for prices, amounts, taxes, advances and component quantities. NumeroDecimaliQuantita
    ''' is used for line quantities. NumeroDecimaliSconti is used for discount percentages.
    ''' </summary>
    Dim NumeroDecimaliValori As Integer
    Dim NumeroDecimaliQuantita As Integer
    Dim NumeroDecimaliSconti As Integer

    ''' <summary>
    ''' ListaParametri must not be Nothing, because ContainsKey is called on it. Number parsing has
    ''' no Try block here, so a non-numeric, non-blank value makes Integer.Parse throw
    ''' FormatException out of the constructor.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal ListaParametri As Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
        FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)
        FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
        FunzioniScadenziari = New PWKernel.FunzioniScadenziari(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

        ' Defaults of 2 decimals stay in force whenever a key is missing or its value is blank.
        NumeroDecimaliQuantita = 2
        NumeroDecimaliSconti = 2
        NumeroDecimaliValori = 2

        ' Concatenating with "" turns a Nothing value into an empty string, so Nothing counts as
        ' blank. For example, a value of "3" sets three decimals, and a price of 5 then prints as
        ' "5.000".
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then
            NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
        End If

        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
            NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
        End If

        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then
            NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
        End If

    End Sub

    ''' <summary>
    ''' Prints the invoice with key ChiaveFattura and returns the path as transformed by
    ''' Utility.CryptData. On any exception it logs against Login.Utente and returns "", so callers
    ''' must treat "" as failure because nothing is rethrown.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String

        Dim DBData As New OdbcConnection
        Dim DBsys As New OdbcConnection
        Try
            ' DBData (company data) serves the invoice, customer, lines and lookups, while DBsys
            ' (system) serves the page header and the company bank. Both are opened before any
            ' query, so a connection failure goes straight to the Catch and no file is written.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            '******************* RECUPERO LA FATTURA *********************'
            Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            ' A non-positive Chiave means the header was not found. Throwing here sends control to
            ' the Catch, so no PDF is created for an unknown key.
            If Fattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

            Dim RaggruppaRigheUguali As Boolean = False
            ' Only the ModelloParametrico setting switches to grouped printing. Every other value
            ' prints lines one by one with their DDT reference rows.
            If Fattura.RaggruppaRighe = PWKernel.FunzioniFattureVendita.RaggrupaRighe.ModelloParametrico Then
                RaggruppaRigheUguali = True
            End If

            '******************* RECUPERO IL CLIENTE *********************************'            
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Fattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.TuttiGliIndirizzi)
            ' The customer is loaded with all addresses because the header block prints the first
            ' one. A blank Codice means the record was not found, and the throw aborts the print.
            If (Intestatario.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Fattura.IntestatarioOriginale)

            '******************* NOME DEL DOCUMENTO *********************************'
            Dim NomeFile As String = "FTV_" & Utility.ValidateString(Fattura.NumeroFattura & "_" & Fattura.DataFattura) & ".pdf"
            ' The file name is appended to the directory returned by Utility.CreatePath with no
            ' separator added between them.
            Dim Percorso As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.ARCHIVIO_BASEDATI, "GENERIC") & NomeFile

            '*********************************************************************
            '******************* CREAZIONE DEL REPORT ******************************
            '*********************************************************************
            Dim Report As New Siberix.Report.Report
            ' PDF and every method it calls catch their own exceptions, so control returns here
            ' even if layout stopped midway, and whatever was built is still published.
            PDF(DBData, DBsys, Report, Fattura, Intestatario, RaggruppaRigheUguali)
            ' Writes the report to Percorso in PDF format. An exception here, such as an
            ' unwritable path, reaches the Catch and the method returns "".
            Report.Publish(Percorso, FileFormat.PDF)

            ' The connections are closed here on the success path. The Finally block checks State
            ' before closing, so it does not close them a second time.
            DBData.Close()
            DBsys.Close()
            'Ritorno Il File.
            Return Utility.CryptData(Percorso)
        Catch ex As Exception
            ' The exception is only logged, so the caller learns of the failure solely through the
            ' empty return value.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Runs on every exit path. The state check also covers the case where the first Open
            ' threw and the second connection was never opened.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    'PDF
    Public Sub PDF(ByRef DBData As OdbcConnection, ByRef DBsys As OdbcConnection, ByRef Report As Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal AssociaRigheUguali As Boolean)

        ' PDF is Public, so it can be called with the caller's own connections and report object.
        ' It must set Language before the layout helpers run, because every one of them reads that
        ' field.
        Try
            'RECUPERO LA LINGUA DEI LABELS PER CREARE IL DOCUMENTO PDF
            If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                ' A nation code of 0 or 82 on the customer record loads the "it" labels, and any
                ' other code loads "en". The test reads Intestatario.Nazione, not the nation of
                ' the customer's address.
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If

            'AGGIUNGO LA SECTION (PAGINA)
            Dim Section As ISection = Report.AddSection
            ' The whole invoice is one A4 portrait section. The layout below relies on page
            ' numbering and the repeating table headers to spread it over several pages.
            Section.PageSize = PageSizes.A4
            Section.PageOrientation = PageOrientation.Portrait

            Dim ReportPegasoWeb As PWKernel.Report = New PWKernel.Report(Login)
            ' The page header is drawn by PWKernel.Report.Vall_Header_V from the system
            ' connection, before the footer and body are added.
            ReportPegasoWeb.Vall_Header_V(Section, DBsys)

            'TABELLA DEL FOOTER (NUMERO PAGINA)
            PDF_Footer(Section, TestataFattura, Intestatario)

            'AGGIUNGO IL BODY
            Dim Container As IContainer = Section.AddContainer("ContainerDati")
            ' Everything below the page header goes into the container "ContainerDati", inside a
            ' single main table built by PDF_Body.
            PDF_Body(DBData, DBsys, Container, TestataFattura, Intestatario, AssociaRigheUguali)

        Catch ex As Exception
            ' Errors are logged and swallowed, so GeneraStampa goes on to publish the partially
            ' built report.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a 20-high footer repeated on every page. It holds an optional notice line and the
    ''' page-numbering template.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try

            Dim StyleFooter As New Text.Style(New Font(Carattere, 8), Brushes.Black)

            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            Footer.Repeat = True
            Footer.Height = 20

            ' Fixed 575-wide table; its notice cell takes a relative width of 80.
            Dim Table As Siberix.Report.Table.ITable = Footer.AddTable(10, 0)
            Table.Width = New FixedWidth(575)
            ' The notice is printed only when the customer's nation code is 82 and DataFattura,
            ' read as a yyyyMMdd integer, is at or after the fixed threshold. Comparing yyyyMMdd
            ' integers gives the same order as comparing the dates.
            If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
                Dim Riga As Siberix.Report.Table.IRow = Table.AddRow()
                Dim Cella As Siberix.Report.Table.ICell = Riga.AddCell
                Cella.Width = New RelativeWidth(80)
                Dim Testo As Text.IText = Cella.AddText

                Testo.Alignment.Horizontal = Alignment.Left
                Testo.Alignment.Vertical = Alignment.Bottom

                Testo.Style = StyleFooter
                Testo.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If


            Dim Numerazione_Pagine As New Siberix.Report.Section.PageNumbering()
            ' Builds the numbering text from the two dictionary labels around the {0} and {1}
            ' placeholders, which the report's page numbering fills in. A missing "germ_pagina" or
            ' "germ_di" key throws before Section.PageNumbering is set, so no page numbers appear.
            Numerazione_Pagine.Template = Language("germ_pagina") & " {0} " & Language("germ_di") & " {1}"
            Numerazione_Pagine.Style = StyleFooter
            Numerazione_Pagine.OffsetY = -3
            Numerazione_Pagine.Continue = False
            Numerazione_Pagine.SkipFirst = False
            Section.PageNumbering = Numerazione_Pagine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a full-width main table with spacings of 20 at top and sides and 5 at the bottom. It
    ''' then adds the data row (customer header and invoice lines) and, after it, the totals row.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal AssociaRigheUguali As Boolean)

        Try

            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable()
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' A single Hashtable instance is passed to both the line printers and the totals row.
            ' ByRef parameters carry the same reference through every level.
            Dim ElencoImponibili As New Hashtable


            'DATI PRINCIPALI DELLA FATTURA
            PDF_Body_Dati(DBData, DBSys, TablePrincipale, TestataFattura, ElencoImponibili, AssociaRigheUguali, Intestatario)

            ' Added after the data row so the due dates, VAT summary and grand total follow the
            ' last invoice line.
            PDF_Body_TabellaFooter(DBData, TablePrincipale, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one row whose single cell holds a nested table. That nested table gets the customer
    ''' block as its repeating header and the product table as its body.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal AssociaRigheUguali As Boolean, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try
            'DATI PRINCIPALI FATTURA
            Dim Riga As Siberix.Report.Table.IRow = TablePrincipale.AddRow

            Dim Cella_1 As Siberix.Report.Table.ICell = Riga.AddCell()
            ' A table nested in one cell has its own Header, so the customer block can repeat on
            ' each page independently of the main table.
            Dim Table_1 As Siberix.Report.Table.ITable = Cella_1.AddTable

            Table_1.Spacings.All = 0
            'RECUPERO LA CAUSALE DI VENDITA
            Dim ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)
            ' The causale drives the document title and the InvertiImportoImposta amount rule. If
            ' it is not found, the throw skips both header and lines for this row, although
            ' PDF_Body still adds the totals row.
            If (ObjCausale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)

            'STAMPO LA PARTE DI INTESTAZIONE DEL CLIENTE
            PDF_Body_Dati_Intestazione(DBData, DBSys, Table_1, TestataFattura, ObjCausale, Intestatario)

            'DATI DELLE RIGHE DOCUMENTO
            PDF_Body_Dati_RigheDoc(DBData, Table_1, TestataFattura, ElencoImponibili, AssociaRigheUguali, ObjCausale)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    ''' <summary>
    ''' Fills the repeating header of the nested table. The left half holds the title plus number,
    ''' date and causale. The right half holds the customer. Full-width rows follow for payment
    ''' mode, VAT number and fiscal code, then the customer bank and the company bank. Labels use
    ''' the 4-point style and values use 7 points.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try
            Dim StyleTitolo As New Text.Style(New Font(Carattere, 12, FontStyle.Bold), Brushes.Black)
            Dim StyleNomeCampo As New Text.Style(New Font(Carattere, 7, FontStyle.Bold), Brushes.Black)
            Dim StyleCampo As New Text.Style(New Font(Carattere, 7), Brushes.Black)
            Dim StyleNormale As New Text.Style(New Font(Carattere, 4), Brushes.Black)

            Dim Testata As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' With Repeat on, the whole customer block is reprinted at the top of each page the
            ' invoice lines continue onto.
            Testata.Repeat = True

            Dim Cell As Siberix.Report.Table.ICell = Testata.AddCell()
            Dim ParteSinistra As Siberix.Report.Table.ITable = Cell.AddTable()

            '******************* PARTE CENTRALE DELLA FATTURA *********************'
            Dim RigaParteCentrale As Siberix.Report.Table.IRow = ParteSinistra.AddRow()
            ' The first 50% cell holds the title and document data. A second 50% cell, added later
            ' on the same row, holds the customer.
            Dim CellaCentrale As Siberix.Report.Table.ICell = RigaParteCentrale.AddCell()
            CellaCentrale.Width = New RelativeWidth(50)
            CellaCentrale.Paddings.Top = 10

            Dim SubTablePrincipale As Siberix.Report.Table.ITable = CellaCentrale.AddTable()

            Dim RigaTitolo As Siberix.Report.Table.IRow = SubTablePrincipale.AddRow
            Dim CellaTitolo As Siberix.Report.Table.ICell = RigaTitolo.AddCell
            CellaTitolo.Width = New RelativeWidth(100)
            CellaTitolo.Paddings.Top = 8
            CellaTitolo.Paddings.Left = 3
            CellaTitolo.Alignment.Vertical = Alignment.Bottom

            Dim Testo As Text.IText = CellaTitolo.AddText()
            Testo.Spacings.Bottom = 3
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleTitolo
            ' A credit-note causale always gets the "germ_notacredito" title, even when PreFattura
            ' is set. Otherwise PreFattura chooses between the "germ_prefattura" and
            ' "germ_fattura" labels.
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaCredito Then
                Testo.AddContent(Language("germ_notacredito"))
            Else
                If TestataFattura.PreFattura = True Then
                    Testo.AddContent(Language("germ_prefattura"))
                Else
                    Testo.AddContent(Language("germ_fattura"))
                End If

            End If

            ' Label row with widths 25/25/50. The value row below uses the same widths, so number,
            ' date and causale line up under their labels. The left and top borders draw the grid.
            RigaTitolo = SubTablePrincipale.AddRow
            CellaTitolo = RigaTitolo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Width = New RelativeWidth(25)

            CellaTitolo.Borders.Top = New Border(Pens.Black)
            CellaTitolo.Borders.Left = New Border(Pens.Black)


            Testo = CellaTitolo.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleNormale
            Testo.AddContent(Language("germ_numerofattura"))


            CellaTitolo = RigaTitolo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Width = New RelativeWidth(25)

            CellaTitolo.Borders.Top = New Border(Pens.Black)


            Testo = CellaTitolo.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleNormale
            Testo.AddContent(Language("germ_datafattura"))


            CellaTitolo = RigaTitolo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Width = New RelativeWidth(50)

            CellaTitolo.Borders.Top = New Border(Pens.Black)
            CellaTitolo.Borders.Left = New Border(Pens.Black)


            Testo = CellaTitolo.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleNormale
            Testo.AddContent(Language("germ_causale"))


            RigaTitolo = SubTablePrincipale.AddRow
            CellaTitolo = RigaTitolo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Width = New RelativeWidth(25)


            CellaTitolo.Borders.Left = New Border(Pens.Black)

            Testo = CellaTitolo.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo
            Testo.AddContent(TestataFattura.NumeroFattura)

            CellaTitolo = RigaTitolo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Width = New RelativeWidth(25)


            Testo = CellaTitolo.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo
            Dim DataFattura As String = ""
            ' Only a date accepted by Utility.IsDate is converted from yyyyMMdd to dd/MM/yyyy.
            ' Otherwise the cell receives an empty string.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                DataFattura &= Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            Testo.AddContent(DataFattura)


            CellaTitolo = RigaTitolo.AddCell
            CellaTitolo.Paddings.Vertical = 2
            CellaTitolo.Paddings.Horizontal = 3
            CellaTitolo.Width = New RelativeWidth(50)

            CellaTitolo.Borders.Left = New Border(Pens.Black)


            Testo = CellaTitolo.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo
            ' The causale code is shown as its DESCRIZIONE from an_causaliven. A blank code writes
            ' a single space so the cell still holds a text line.
            If (TestataFattura.Causale & "").Trim <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE") & "")
            Else
                Testo.AddContent(" ")
            End If

            '******************* PARTE DESTRA DELLA FATTURA *********************'
            Dim TableDestra As Siberix.Report.Table.ITable
            Dim RigaDestra As Siberix.Report.Table.IRow
            Dim CellaDestra As Siberix.Report.Table.ICell


            '*************** PARTE DESTINATARIO **************'
            Dim CellSinistra As Siberix.Report.Table.ICell = RigaParteCentrale.AddCell
            ' Right half of the title row; its nested table holds the customer label and the
            ' address lines.
            CellSinistra.Width = New RelativeWidth(50)

            TableDestra = CellSinistra.AddTable

            'INTESTAZIONE INTESTATARIO
            RigaDestra = TableDestra.AddRow
            CellaDestra = RigaDestra.AddCell
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Borders.Left = New Border(Pens.Black)
            CellaDestra.Borders.Right = New Border(Pens.Black)
            CellaDestra.Borders.Top = New Border(Pens.Black)
            CellaDestra.Width = New RelativeWidth(100)

            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleNormale
            Testo.AddContent(Language("germ_intestatario"))


            'RECUPERO DEL DESTINATARIO
            RigaDestra = TableDestra.AddRow()
            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 5
            CellaDestra.Width = New RelativeWidth(100)

            CellaDestra.Borders.Right = New Border(Pens.Black)
            CellaDestra.Borders.Left = New Border(Pens.Black)

            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo

            Dim Destinatario As String = ""

            'RECUPERO SOLO IL PRIMO INDIRIZZO DELL'INTESTATARIO. MI RAPPRESENTA L'INDIRIZZO PRINCIPALE.
            Dim Indirizzo As New PWKernel.FunzioniElementi.AnagraficaIndirizzo
            ' A list that is Nothing, DBNull or empty produces a string made of two line breaks,
            ' which renders as three empty lines in place of the address.
            If Intestatario.Indirizzi IsNot Nothing AndAlso Intestatario.Indirizzi IsNot DBNull.Value AndAlso Intestatario.Indirizzi.Count > 0 Then
                Indirizzo = Intestatario.Indirizzi(0)
                ' The layout is code, then company name, then street and house number, then CAP,
                ' locality and province, then the nation description looked up in an_nazioni by
                ' the address's own nation code.
                Destinatario = Intestatario.Codice & Environment.NewLine & Intestatario.RagioneSociale & Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico
                Destinatario &= Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
                Destinatario &= Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE") & ""
            Else
                Destinatario = ""
                Destinatario &= Environment.NewLine
                Destinatario &= Environment.NewLine
            End If

            Testo.AddContent(Destinatario)

            '**************** PARTE MODALITà DI PAGAMENTO ************************'
            RigaDestra = ParteSinistra.AddRow()
            ' Rows added to ParteSinistra span the full header width, below the title and customer
            ' halves. Here the widths are 50/25/25 for payment mode, VAT number and fiscal code.
            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(50)

            CellaDestra.Borders.Top = New Border(Pens.Black)
            CellaDestra.Borders.Left = New Border(Pens.Black)

            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleNormale
            Testo.AddContent(Language("germ_modalitapagamento"))

            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(25)

            CellaDestra.Borders.Top = New Border(Pens.Black)

            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleNormale
            Testo.AddContent(Language("germ_piva"))


            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(25)
            CellaDestra.Borders.Right = New Border(Pens.Black)
            CellaDestra.Borders.Top = New Border(Pens.Black)

            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleNormale
            Testo.AddContent(Language("germ_codfis"))


            '**************** PARTE VALORI MODALITà DI PAGAMENTO E P.IVA ***********************'
            RigaDestra = ParteSinistra.AddRow()
            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(50)

            CellaDestra.Borders.Left = New Border(Pens.Black)

            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo
            ' The payment mode is shown as its DESCRIZIONE from an_modpag. A blank code writes a
            ' single space.
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE") & "")
            Else
                Testo.AddContent(" ")
            End If

            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(25)


            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo
            ' A VAT number that is empty or exactly "0" is treated as absent, and a space is
            ' printed instead.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                Testo.AddContent(Intestatario.PartitaIVA)
            Else
                Testo.AddContent(" ")
            End If

            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(25)
            CellaDestra.Borders.Right = New Border(Pens.Black)

            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo
            ' The same rule applies to the fiscal code: an empty string or "0" prints a space.
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                Testo.AddContent(Intestatario.CodiceFiscale)
            Else
                Testo.AddContent(" ")
            End If

            '**************** PARTE COORDINATE BANCARIE DESTINATARIO E AZIENDA ***********************'
            Dim Banca As New PWKernel.FunzioniAnagrafiche.Banca
            ' A separate FunzioniAnagrafiche built with the same Login is used only for the
            ' customer bank lookup.
            Dim ObjFAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)

            'PARTE DESTINATARIO
            If TestataFattura.BancaCliente <> "" Then
                ' The bank is looked up only when BancaCliente is not "". If it is not found, the
                ' throw lands in this method's Catch, so the two bank rows are never drawn, while
                ' the header built so far stays.
                Banca = ObjFAnagrafiche.RecuperaBanca(DBData, TestataFattura.BancaCliente)
                If (Banca.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaBanca_" & TestataFattura.BancaCliente)
            End If

            RigaDestra = ParteSinistra.AddRow()
            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(40)

            CellaDestra.Borders.Top = New Border(Pens.Black)
            CellaDestra.Borders.Left = New Border(Pens.Black)

            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo
            If (Banca.Codice & "").Trim <> "" Then
                Testo.AddContent("Vs." & Language("germ_banca") & ": " & Banca.Descrizione)
            Else
                Testo.AddContent(" ")
            End If

            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(20)
            CellaDestra.Borders.Top = New Border(Pens.Black)

            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo
            Dim AbiCab As String = " "

            If (Banca.Codice & "").Trim <> "" Then
                ' ABI and CAB are left-padded with zeros to five characters, for example "123"
                ' becomes "00123". With no customer bank, the cell holds a single space.
                AbiCab = " ABI: " & Banca.Abi.PadLeft(5, "0"c) & " - CAB: " & Banca.Cab.PadLeft(5, "0"c)
            End If

            Testo.AddContent(AbiCab)

            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(40)
            CellaDestra.Borders.Right = New Border(Pens.Black)
            CellaDestra.Borders.Top = New Border(Pens.Black)
            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo
            ' The customer IBAN comes from AttributiFinanziari and is printed even when no
            ' customer bank is set, in which case only the label and colon may show.
            Testo.AddContent(Language("germ_iban") & ": " & Intestatario.AttributiFinanziari.IBAN)

            'PARTE AZIENDA
            Dim CodiceBancaAzienda As String = ""
            Dim IBANAzienda As String = ""
            Dim DescrizioneBancaAzienda As String = ""

            If (TestataFattura.BancaAppoggio & "").Trim <> "" Then
                ' The company bank is read from the system connection by BancaAppoggio. Its code,
                ' IBAN and description are copied only when CodiceBanca is non-blank; otherwise
                ' all three stay "".
                Dim ObjBancaAzienda As PWKernel.FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(DBSys, TestataFattura.BancaAppoggio)
                If (ObjBancaAzienda.CodiceBanca & "").Trim <> "" Then
                    CodiceBancaAzienda = ObjBancaAzienda.CodiceBanca
                    IBANAzienda = ObjBancaAzienda.Iban
                    DescrizioneBancaAzienda = ObjBancaAzienda.Descrizione
                End If
            End If

            RigaDestra = ParteSinistra.AddRow()
            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(40)


            CellaDestra.Borders.Left = New Border(Pens.Black)
            CellaDestra.Borders.Bottom = New Border(Pens.Black)


            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo
            ' When the company bank exists but has no description, its code is shown in its place.
            ' With no bank, only the "Ns." label prints.
            If CodiceBancaAzienda <> "" Then
                If DescrizioneBancaAzienda = "" Then DescrizioneBancaAzienda = CodiceBancaAzienda
            Else
                DescrizioneBancaAzienda = ""
            End If
            Testo.AddContent("Ns." & Language("germ_banca") & ": " & DescrizioneBancaAzienda)


            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(20)
            CellaDestra.Borders.Bottom = New Border(Pens.Black)


            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo

            ' The company bank's ABI and CAB are each fetched with a separate an_banche lookup on
            ' the data connection by bank code, then zero-padded to five characters. Without a
            ' code, only the " ABI:  - CAB: " labels print.
            If CodiceBancaAzienda <> "" Then
                DescrizioneBancaAzienda = " ABI: "
                Dim CodeValueABI As String = Utility.GetCodeValue(DBData, "an_banche", CodiceBancaAzienda, "CODICE", "ABI") & ""
                DescrizioneBancaAzienda &= CodeValueABI.PadLeft(5, "0"c)
                DescrizioneBancaAzienda &= " - CAB: "
                Dim CodeValueCAB As String = Utility.GetCodeValue(DBData, "an_banche", CodiceBancaAzienda, "CODICE", "CAB") & ""
                DescrizioneBancaAzienda &= CodeValueCAB.PadLeft(5, "0"c)
            Else
                DescrizioneBancaAzienda = " ABI: "
                DescrizioneBancaAzienda &= " - CAB: "
            End If
            Testo.AddContent(DescrizioneBancaAzienda)

            CellaDestra = RigaDestra.AddCell()
            CellaDestra.Paddings.Vertical = 2
            CellaDestra.Paddings.Horizontal = 3
            CellaDestra.Width = New RelativeWidth(40)
            CellaDestra.Borders.Bottom = New Border(Pens.Black)
            CellaDestra.Borders.Right = New Border(Pens.Black)
            Testo = CellaDestra.AddText()
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCampo
            ' Both branches print the IBAN label; only a non-empty company IBAN adds a value after
            ' the colon.
            If IBANAzienda <> "" Then
                Testo.AddContent(Language("germ_iban") & ": " & IBANAzienda)
            Else
                Testo.AddContent(Language("germ_iban") & ": ")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a row holding the product table, which has a top border and vertical spacing of 3. It
    ''' then fills the table with the column header, the lines (grouped or not), the optional DDT
    ''' block, the page-break divider and a closing row.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal AssociaRigheUguali As Boolean, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try


            Dim Riga As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim Cella_1 As Siberix.Report.Table.ICell = Riga.AddCell()
            Dim Table_1 As Siberix.Report.Table.ITable = Cella_1.AddTable

            Table_1.Spacings.Vertical = 3
            Table_1.Borders.Top = New Border(Pens.Black)

            'TESTATA TABELLA PRODOTTI
            PDF_Body_Dati_RigheDoc_Header(Table_1)
            'STAMPO LE RIGHE DEL DOCUMENTO DI MAGAZZINO
            If AssociaRigheUguali Then
                ' The grouped path merges equal lines and prints no per-DDT reference rows; the
                ' plain path prints every line with its DDT references.
                PDF_Body_DatiDoc_RigheDoc_Dati_AssociaRigheUguali(DBData, Table_1, TestataFattura, ElencoImponibili, ObjCausale)
            Else
                PDF_Body_DatiDoc_RigheDoc_Dati(DBData, Table_1, TestataFattura, ElencoImponibili, ObjCausale)
            End If

            ' Stays True unless grouped printing found associated DDTs. It decides whether the
            ' closing row draws the inner column borders.
            Dim GestioneDDTAssociate As Boolean = True
            If AssociaRigheUguali Then
                'STAMPO TUTTIE LE DDT ASSOCIATE
                Dim ListaDDT As SortedList = FunzioniFattureVendita.RecuperaDDTAssociateAFattura(DBData, TestataFattura.Chiave)
                ' Grouped lines carry no DDT reference rows, so this block is the only place the
                ' associated DDTs appear in that mode. An empty list leaves the flag True.
                If ListaDDT.Count > 0 Then
                    PDF_Body_Dati_DDTAssociate(DBData, Table_1, TestataFattura, ListaDDT)
                    GestioneDDTAssociate = False
                End If
            End If


            PDF_Body_DatiDoc_Divider(DBData, Table_1)

            ' The closing row has eight cells with widths 13/37/5/10/10/10/10/5, summing to 100
            ' like the header. Its bottom borders close the product grid.
            Dim Row As Siberix.Report.Table.IRow = Table_1.AddRow

            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            Cell.Width = New RelativeWidth(13)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            ' The first cell carries a group set to full relative height with a stretcher inside
            ' it.
            Dim Group As Siberix.Report.IGroup = Cell.AddGroup
            Group.Height = New RelativeHeight(100)
            Dim Stretcher As Siberix.Report.IStretcher = Group.AddStretcher

            Cell = Row.AddCell()
            Cell.Borders.Bottom = New Border(Pens.Black)
            ' After the DDT block, which is a single full-width cell with no column lines, only
            ' the outer borders are drawn, so no inner separators appear under it.
            If GestioneDDTAssociate Then Cell.Borders.Left = New Border(Pens.Black)
            If GestioneDDTAssociate Then Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(37)

            Cell = Row.AddCell()
            Cell.Borders.Bottom = New Border(Pens.Black)
            If GestioneDDTAssociate Then Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(5)

            Cell = Row.AddCell()
            Cell.Borders.Bottom = New Border(Pens.Black)
            If GestioneDDTAssociate Then Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)

            Cell = Row.AddCell()
            Cell.Borders.Bottom = New Border(Pens.Black)
            If GestioneDDTAssociate Then Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)

            Cell = Row.AddCell()
            Cell.Borders.Bottom = New Border(Pens.Black)
            If GestioneDDTAssociate Then Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)

            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(10)
            If GestioneDDTAssociate Then Cell.Borders.Right = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)


            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(5)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the repeating column header of the product table: eight grey cells with widths
    ''' 13/37/5/10/10/10/10/5. Every data row in the class reuses these widths so that borders
    ''' align.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            'CREO UNO Stylee PER L'HEADER
            Dim StyleHeader As New Siberix.Report.Text.Style(New Font(Carattere, 7, FontStyle.Bold), Brushes.Black)

            ' One light-grey brush is shared by all eight header cells.
            Dim Brush As New SolidColorBrush(New Color(System.Drawing.Color.LightGray))

            'AGGIUNGO QUESTA RIGA AD OGNI PAGINA
            Dim Testata As Siberix.Report.Table.IHeader = TablePrincipale.Header
            Testata.Repeat = True

            Dim Cella_1 As Siberix.Report.Table.ICell = Testata.AddCell()
            'RIPETO LA TABELLA ALL'INTERNO DELLA PRIMA CELLA CREATA PER AVERE TANTE PICCOLE TABELLE IN COLONNA
            Dim Table_1 As Siberix.Report.Table.ITable = Cella_1.AddTable
            'IMPOSTO LO SPAZIO DALLA CELLA A ZERO PER OTTENERE I BORDI DELLA TABELLA VICINI TRA LORO
            Table_1.Spacings.All = 0

            ' Columns in order: code, description, unit, quantity, price, discounts, amount, VAT.
            ' "Cod" and "UM" are fixed text; the other headings come from the dictionary.
            Dim Riga As Siberix.Report.Table.IRow = Table_1.AddRow

            Dim Cell As Siberix.Report.Table.ICell = Riga.AddCell
            Cell.Background.Brush = Brush
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(13)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle

            Dim Testo As Siberix.Report.Text.IText = Cell.AddText

            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StyleHeader
            Testo.AddContent("Cod")

            Cell = Riga.AddCell
            Cell.Background.Brush = Brush
            Cell.Width = New RelativeWidth(37)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle

            Testo = Cell.AddText

            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleHeader
            Testo.AddContent(Language("germ_articolo"))

            Cell = Riga.AddCell
            Cell.Background.Brush = Brush
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle


            Testo = Cell.AddText


            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StyleHeader
            Testo.AddContent("UM")


            Cell = Riga.AddCell
            Cell.Background.Brush = Brush
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle


            Testo = Cell.AddText


            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StyleHeader
            Testo.AddContent(Language("germ_quantita"))


            Cell = Riga.AddCell
            Cell.Background.Brush = Brush
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle


            Testo = Cell.AddText

            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StyleHeader
            Testo.AddContent(Language("germ_prezzo"))


            Cell = Riga.AddCell
            Cell.Background.Brush = Brush
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle


            Testo = Cell.AddText

            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StyleHeader
            Testo.AddContent(Language("germ_sconti"))


            Cell = Riga.AddCell
            Cell.Background.Brush = Brush
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle


            Testo = Cell.AddText

            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StyleHeader
            Testo.AddContent(Language("germ_importo"))


            Cell = Riga.AddCell
            Cell.Background.Brush = Brush
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle


            Testo = Cell.AddText

            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StyleHeader
            Testo.AddContent(Language("germ_iva"))


            Testata.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    ''' <summary>
    ''' Prints the ungrouped lines in this order: header notes, each invoice line with DDT reference
    ''' rows, component rows and detail notes, then footer notes, advances and a blank closing row.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)

        Try

            Dim Stile As New Siberix.Report.Text.Style(New Font(Carattere, 7), Brushes.Black)

            Dim Riga As Siberix.Report.Table.IRow = Nothing
            Dim Cella As Siberix.Report.Table.ICell = Nothing
            Dim Testo As Siberix.Report.Text.IText = Nothing


            ' The invoice notes are fetched once and filtered twice: TESTATA notes before the
            ' lines and FONDO notes after them. Notes with any other POSIZIONE never print here.
            Dim Col_Note As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.DatiTestNoteForm)

            For Each Nota As PWKernel.FunzioniCommenti.Nota In Col_Note
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" Then
                    ' FATTURA must equal "true" after trimming and lower-casing; a Nothing value
                    ' becomes "" and fails the test.
                    If (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then

                        ' A note row puts text only in the 37-wide description column. The other
                        ' seven cells are empty but keep their borders so the grid stays
                        ' continuous.
                        Riga = Table.AddRow
                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(13)

                        Cella = Riga.AddCell
                        Cella.Width = New RelativeWidth(37)
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Testo = Cella.AddText
                        Testo.Alignment.Horizontal = Alignment.Left
                        Testo.Style = Stile
                        Testo.AddContent(Nota.Nota)


                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(5)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(10)
                        Cella.Borders.Right = New Border(Pens.Black)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(5)
                        Cella.Borders.Right = New Border(Pens.Black)

                    End If
                End If
            Next

            Dim BeforeValueSconto As Decimal = 0
            Dim BeforeValueIva As Decimal = 0
            ' Holds the previous line's ChiaveDDT as text. Starting at "" makes the first line
            ' always count as a change. For example, DDT keys 5,5,7 give reference rows before the
            ' first and third lines, and 5,7,5 give three reference rows. A key of 0 updates the
            ' tracker but prints no reference.
            Dim DDT_Year_Number As String = ""

            'RECUPERO LE RIGHE DEL DOCUMENTO DI MAGAZZINO
            Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, , True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.DatiTestNoteForm)

            'CICLO LE RIGHE E LE AGGIUNGO
            For Each Riga_Fattura As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe

                If DDT_Year_Number <> Riga_Fattura.ChiaveDDT.ToString Then

                    'RICERCA DATI PER RIFERIMENTO DDT
                    DDT_Year_Number = Riga_Fattura.ChiaveDDT.ToString
                    Dim ObjTestataDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita = New PWKernel.FunzioniDDTVendita.TestataDDTVendita
                    If CDbl(DDT_Year_Number) > 0 Then
                        ObjTestataDDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, CInt(DDT_Year_Number))
                        ' An unknown DDT throws into this method's Catch, so the remaining lines,
                        ' footer notes, advances and closing row are not printed.
                        If ObjTestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")

                        'STAMPO LA RIGA DI RIFERIMENTO A NUMERO E DATA DEL DDT
                        Riga = Table.AddRow

                        Cella = Riga.AddCell
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(13)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Cella = Riga.AddCell
                        Cella.Width = New RelativeWidth(37)
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Testo = Cella.AddText
                        Testo.Alignment.Horizontal = Alignment.Left
                        Testo.Style = Stile
                        ' The text is "Riferimento " plus the numddt and dataddt labels, or the
                        ' raw key names when a label is missing. DataDDT is parsed as yyyyMMdd and
                        ' shown as dd/MM/yyyy, so a malformed date throws FormatException into the
                        ' Catch.
                        Dim RiferimentoDDT As String = "Riferimento "
                        If Language.ContainsKey("numddt") Then RiferimentoDDT &= Language("numddt") Else RiferimentoDDT &= "numddt"
                        RiferimentoDDT &= " " & ObjTestataDDT.NumeroDDT & " "
                        If Language.ContainsKey("dataddt") Then RiferimentoDDT &= Language("dataddt") Else RiferimentoDDT &= "dataddt"
                        RiferimentoDDT &= " " & Date.ParseExact(ObjTestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString(("dd/MM/yyyy"))
                        Testo.AddContent(RiferimentoDDT)


                        Cella = Riga.AddCell()
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(5)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Cella = Riga.AddCell()
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Cella = Riga.AddCell()
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Cella = Riga.AddCell()
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Cella = Riga.AddCell()
                        Cella.Width = New RelativeWidth(10)
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Cella = Riga.AddCell()
                        Cella.Width = New RelativeWidth(5)
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle


                    End If
                End If

                ' Lines of type Commento_TableAssociated produce no row at all, including no
                ' component or note rows; their DDT reference row above is still printed.
                If Riga_Fattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento_TableAssociated Then
                    Dim Descrizione_Prodotto As String = Riga_Fattura.DescrizioneProdotto

                    Riga = Table.AddRow

                    Cella = Riga.AddCell
                    Cella.Borders.Left = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(13)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Alignment.Middle

                    Testo = Cella.AddText
                    Testo.Alignment.Horizontal = Alignment.Center
                    Testo.Style = Stile
                    Testo.AddContent(Riga_Fattura.Prodotto)

                    Cella = Riga.AddCell
                    Cella.Width = New RelativeWidth(37)
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Borders.Left = New Border(Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Alignment.Middle

                    Testo = Cella.AddText
                    Testo.Alignment.Horizontal = Alignment.Left
                    Testo.Style = Stile
                    Testo.AddContent(Descrizione_Prodotto)


                    Cella = Riga.AddCell()
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(5)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Alignment.Middle

                    Testo = Cella.AddText

                    Testo.Alignment.Horizontal = Alignment.Center
                    Testo.Style = Stile
                    If Riga_Fattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento_TableAssociated Then
                        Testo.AddContent(Riga_Fattura.UnitaMisura)
                    End If


                    Cella = Riga.AddCell()
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Alignment.Middle

                    ' The quantity appears only when it is above zero and the line type is
                    ' Ricambio, WagesCost or Commento_TableAssociated. An Articolo line therefore
                    ' shows no quantity. A Ricambio of 2.5 with two decimals shows "2.50".
                    If Riga_Fattura.Quantita > 0 AndAlso (Riga_Fattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Ricambio OrElse Riga_Fattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.WagesCost OrElse Riga_Fattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento_TableAssociated) Then

                        Testo = Cella.AddText

                        Testo.Alignment.Horizontal = Alignment.Right
                        Testo.Style = Stile
                        Testo.AddContent(Riga_Fattura.Quantita.ToString("N" & NumeroDecimaliQuantita))

                    End If

                    Cella = Riga.AddCell()
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Alignment.Middle

                    Testo = Cella.AddText

                    Testo.Alignment.Horizontal = Alignment.Right
                    Testo.Style = Stile
                    ' A zero price leaves the price cell empty.
                    If Riga_Fattura.Prezzo <> 0 Then
                        Testo.AddContent(Riga_Fattura.Prezzo.ToString("N" & NumeroDecimaliValori))
                    End If

                    Cella = Riga.AddCell()
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(10)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Alignment.Middle


                    Testo = Cella.AddText

                    Testo.Alignment.Horizontal = Alignment.Right
                    Testo.Style = Stile
                    ' Only Sconto1 to Sconto3 are shown. Non-zero values are joined by commas with
                    ' a "%" after each. For example, discounts of 10, 0 and 5 with two decimals
                    ' give "10.00%,5.00%", with separators following the current culture.
                    Dim DescSco As String = ""
                    If Riga_Fattura.Sconto1 <> 0 Then DescSco &= Riga_Fattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
                    If Riga_Fattura.Sconto2 <> 0 Then DescSco &= If(DescSco = "", "", ",") & Riga_Fattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
                    If Riga_Fattura.Sconto3 <> 0 Then DescSco &= If(DescSco = "", "", ",") & Riga_Fattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
                    Testo.AddContent(DescSco)


                    Cella = Riga.AddCell()
                    Cella.Width = New RelativeWidth(10)
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Alignment.Middle

                    Testo = Cella.AddText

                    Testo.Alignment.Horizontal = Alignment.Right
                    Testo.Style = Stile

                    If Riga_Fattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento_TableAssociated Then
                        If Riga_Fattura.Prezzo <> 0 Then
                            ' A zero price leaves the amount empty. InvertiImportoImposta prints
                            ' zero. Omaggio prints the "omaggio" label. Otherwise VaTot is rounded
                            ' to 2 places before formatting, so with 3 decimals 12.3456 becomes
                            ' 12.35 and prints "12.350".
                            If ObjCausale.InvertiImportoImposta Then
                                BeforeValueSconto = 0
                                Testo.AddContent(Math.Round(0D, 2).ToString("N" & NumeroDecimaliValori))
                            Else
                                If Riga_Fattura.Omaggio Then
                                    BeforeValueSconto = 0
                                    Testo.AddContent(Language("omaggio"))
                                Else
                                    BeforeValueSconto = Riga_Fattura.VaTot
                                    Testo.AddContent(Math.Round(BeforeValueSconto, 2).ToString("N" & NumeroDecimaliValori))
                                End If

                            End If
                        End If
                    End If

                    Cella = Riga.AddCell()
                    Cella.Width = New RelativeWidth(5)
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Alignment.Middle

                    Testo = Cella.AddText

                    Testo.Alignment.Horizontal = Alignment.Right
                    Testo.Style = Stile

                    Dim Desc_Iva As String = ""
                    ' The VAT column shows ESENZIONE from an_assogiva when that lookup is
                    ' non-blank, otherwise the raw CodiceIva.
                    If (Riga_Fattura.CodiceIva & "").Trim <> "" Then Desc_Iva = Utility.GetCodeValue(DBData, "an_assogiva", Riga_Fattura.CodiceIva, "CODICE", "ESENZIONE")
                    If (Desc_Iva & "").ToString.Trim <> "" Then
                        Testo.AddContent(Desc_Iva)
                    Else
                        Testo.AddContent(Riga_Fattura.CodiceIva)
                    End If

                    ' Only Articolo lines get their component breakdown, and it is printed before
                    ' the line's detail notes.
                    If Riga_Fattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then
                        PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, Riga_Fattura)
                    End If

                    ' Notes flagged for the invoice are printed after the line, and after its
                    ' components if any.
                    PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, Riga_Fattura)

                End If

            Next

            For Each Nota As PWKernel.FunzioniCommenti.Nota In Col_Note
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" Then
                    ' FONDO notes use the same FATTURA test as the header notes and go after the
                    ' last line.
                    If (Nota.CampiCodice("FATTURA") & "").ToString.ToLower.Trim = "true" Then

                        Riga = Table.AddRow
                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(13)

                        Cella = Riga.AddCell
                        Cella.Width = New RelativeWidth(37)
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Testo = Cella.AddText
                        Testo.Alignment.Horizontal = Alignment.Left
                        Testo.Style = Stile
                        Testo.AddContent(Nota.Nota)


                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(5)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(5)


                    End If
                End If
            Next

            '********************** RIGA ACCONTI PREDEFINITO *********************************'
            Dim Sql_Acconti As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            ' Reads every advance recorded for this invoice; each row becomes one descriptive line
            ' in the product table.
            Dim Cmd_Acconti As New Odbc.OdbcCommand(Sql_Acconti, DBData)
            Dim Da_DataAdapter_Acconti As New Odbc.OdbcDataAdapter(Cmd_Acconti)
            Dim Dt_Acconti As New DataTable
            Da_DataAdapter_Acconti.Fill(Dt_Acconti)

            For Each Riga_Acconto In Dt_Acconti.Rows


                Riga = Table.AddRow

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Left = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(13)


                Cella = Riga.AddCell
                Cella.Width = New RelativeWidth(37)
                Cella.Borders.Left = New Border(Pens.Black)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Left
                Testo.Style = Stile
                ' Shows a fixed Italian sentence with DATA converted from yyyyMMdd to dd/MM/yyyy
                ' and VALORE in the values format, for example 150 shown as "150.00". A malformed
                ' DATA throws into the Catch.
                Testo.AddContent("Già pagato con acconto in data " & Date.ParseExact(Riga_Acconto("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString(("dd/MM/yyyy")) & "  " & Decimal.Parse(Riga_Acconto("VALORE")).ToString("N" & NumeroDecimaliValori))


                Cella = Riga.AddCell()
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(5)

                Cella = Riga.AddCell()
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)

                Cella = Riga.AddCell()
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)

                Cella = Riga.AddCell()
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)

                Cella = Riga.AddCell()
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New RelativeWidth(10)

                Cella = Riga.AddCell()
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New RelativeWidth(5)


            Next

            ' A final empty row keeps the column borders running until the closing row added by
            ' PDF_Body_Dati_RigheDoc.
            Riga = Table.AddRow

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 3
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(13)

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(37)
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = Stile
            Testo.AddContent("")


            Cella = Riga.AddCell()
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(5)

            Cella = Riga.AddCell()
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(10)

            Cella = Riga.AddCell()
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(10)

            Cella = Riga.AddCell()
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(10)

            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Width = New RelativeWidth(10)

            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Width = New RelativeWidth(5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    ''' <summary>
    ''' Adds one row per note of the given invoice line that is flagged for the invoice. Each row
    ''' has the eight-column layout with text only in the description column.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)

        Try
            'STAMPO LE NOTE DI RIPORTO AL DOCUMENTO
            Dim Stile As New Siberix.Report.Text.Style(New Font(Carattere, 7), Brushes.Black)

            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' RIPORTASUFATTURA must read "true" after trimming and lower-casing. TIPONOTA gets
                ' a "0" prefix, so a blank type becomes "0" and a value such as "3" becomes "03"
                ' before it is compared with NotaNonPrevista.
                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & Nota.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.NotaNonPrevista Then
                    Dim Riga As Siberix.Report.Table.IRow = Table.AddRow

                    Dim Cell As Siberix.Report.Table.ICell = Riga.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Left = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(13)

                    Cell = Riga.AddCell
                    Cell.Width = New RelativeWidth(37)
                    Cell.Borders.Left = New Border(Pens.Black)
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Alignment.Middle

                    Dim Testo As Siberix.Report.Text.IText = Cell.AddText
                    Testo.Alignment.Horizontal = Alignment.Left
                    Testo.Style = Stile
                    ' Unlike the other cells, the note is added as rich content, so markup in it
                    ' (such as the <br> used in the VAT summary) is interpreted rather than
                    ' printed.
                    Testo.AddRichContent(Nota.Nota)


                    Cell = Riga.AddCell()
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(5)

                    Cell = Riga.AddCell()
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Riga.AddCell()
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Riga.AddCell()
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Riga.AddCell()
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(10)

                    Cell = Riga.AddCell()
                    Cell.Borders.Right = New Border(Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(5)

                End If
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Prints the component list of an Articolo line: a "compostoda" heading row, then one row per
    ''' component with code, description in the session language, unit and scaled quantity.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)

        Try


            Dim Stile As New Siberix.Report.Text.Style(New Font(Carattere, 7), Brushes.Black)

            'CONTROLLO SE HO DEI KIT ASSOCIATI
            Dim Componenti As String = "SELECT * FROM dt_fatven_rows_dis WHERE CHIAVERIGA='" & RigaFattura.Chiave & "'"
            ' Components are read from dt_fatven_rows_dis by the line key, which is written into
            ' the SQL as a quoted string.
            Dim da_Componenti As New System.Data.Odbc.OdbcDataAdapter(Componenti, DBData)
            Dim dt_Componenti As New DataTable
            da_Componenti.Fill(dt_Componenti)
            ' The heading row is added only when at least one component exists; with none, the
            ' method adds nothing.
            If dt_Componenti.Rows.Count > 0 Then
                Dim Riga As Siberix.Report.Table.IRow = Table.AddRow

                Dim Cell As Siberix.Report.Table.ICell = Riga.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Left = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(13)

                Cell = Riga.AddCell
                Cell.Width = New RelativeWidth(37)
                Cell.Borders.Left = New Border(Pens.Black)
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle

                Dim Testo As Siberix.Report.Text.IText = Cell.AddText
                Testo.Alignment.Horizontal = Alignment.Left
                Testo.Style = Stile
                Testo.AddContent(Language("compostoda"))

                Cell = Riga.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(5)

                Cell = Riga.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Cell = Riga.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Cell = Riga.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Cell = Riga.AddCell()
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(10)

                Cell = Riga.AddCell()
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(5)

            End If
            For Each riga_componenti As DataRow In dt_Componenti.Rows
                Dim DescProd As String = ""
                ' Each component is loaded individually, which means one product query per
                ' component row.
                Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, riga_componenti("PRODOTTO"), True, True)
                For Each DescrizioneProd As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
                    ' The first description whose language matches Login.Lingua (ignoring case)
                    ' and whose type is DocumentoVendita or TuttiDocumenti is used. With no match,
                    ' the description cell stays empty.
                    If DescrizioneProd.Lingua.ToLower = Login.Lingua.ToLower Then
                        If DescrizioneProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DocumentoVendita OrElse DescrizioneProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.TuttiDocumenti Then
                            DescProd = DescrizioneProd.Valore
                            Exit For
                        End If
                    End If
                Next

                Dim Riga As Siberix.Report.Table.IRow = Table.AddRow

                Dim Cell As Siberix.Report.Table.ICell = Riga.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Left = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(13)

                Dim Testo As Siberix.Report.Text.IText = Cell.AddText
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = Stile
                ' The component code is right-aligned, unlike the centred code of the invoice
                ' lines.
                Testo.AddContent(riga_componenti("PRODOTTO").ToString)

                Cell = Riga.AddCell
                Cell.Width = New RelativeWidth(37)
                Cell.Borders.Left = New Border(Pens.Black)
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle

                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Alignment.Left
                Testo.Style = Stile
                Testo.AddContent(DescProd)

                Cell = Riga.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(5)

                Testo = Cell.AddText

                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = Stile
                ' Both callers pass only Articolo lines, so the product's unit is printed for
                ' every component row.
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento_TableAssociated Then
                    Testo.AddContent(Prodotto.UnitaMisura)
                End If

                Cell = Riga.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Testo = Cell.AddText

                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = Stile
                ' The component quantity is COEFFICIENTE times the line quantity, formatted with
                ' the values decimals. For example, 0.5 × 4 gives 2, shown as "2.00".
                Testo.AddContent(Decimal.Parse(riga_componenti("COEFFICIENTE") * RigaFattura.Quantita).ToString("N" & NumeroDecimaliValori))

                Cell = Riga.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Cell = Riga.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Cell = Riga.AddCell()
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(10)

                Cell = Riga.AddCell()
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(5)

            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try


    End Sub
    ''' <summary>
    ''' Sets the product table's divider to a 120-high block, with Inner on, holding a top border
    ''' and the centred "continues on next page" text between dashes.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_Divider(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try


            Dim StyleText As New Siberix.Report.Text.Style(New Font(Carattere, 7), Brushes.Black)

            Dim Divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            Divider.Height = New FixedHeight(120)
            Divider.Inner = True

            Dim Cell As Siberix.Report.Table.ICell = Divider.AddCell()
            Dim SubTable As Siberix.Report.Table.ITable = Cell.AddTable
            SubTable.Spacings.All = 0
            SubTable.Paddings.All = 0

            Dim RigaSubTable As Siberix.Report.Table.IRow = SubTable.AddRow

            Dim CellaSubTable As Siberix.Report.Table.ICell = RigaSubTable.AddCell
            CellaSubTable.Borders.Top = New Border(Pens.Black)
            CellaSubTable.Alignment.Vertical = Alignment.Middle

            Dim Testo As Siberix.Report.Text.IText = CellaSubTable.AddText
            Testo.Style = StyleText
            ' The dictionary label is wrapped in fifteen dashes on each side.
            Testo.Alignment = TextAlignment.Center
            'CONTINUA ALL PAGINA SUCCESSIVA
            Testo.AddContent("--------------- " & Language("germ_continuaallaprossimapagina") & " ---------------")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Delegates the totals row to PDF_Body_TabellaFooter_TotaleFattura.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try
            Dim StyleBold As New Text.Style(New Font(Carattere, 8, FontStyle.Bold), Brushes.Black)
            Dim StyleTime As New Text.Style(New Font(Carattere, 8), Brushes.Black)

            'TOTALE FATTURA
            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Adds a 90-high row to the main table with three cells: due dates (30), the VAT summary (40)
    ''' and the totals (30). Due dates and totals are filled only for an invoice with a positive
    ''' key.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try
            Dim StyleBold As New Text.Style(New Font(Carattere, 8, FontStyle.Bold), Brushes.Black)
            Dim StyleBoldLittle As New Text.Style(New Font(Carattere, 7, FontStyle.Bold), Brushes.Black)
            Dim StyleLittle As New Text.Style(New Font(Carattere, 7), Brushes.Black)
            Dim StyleNormale As New Text.Style(New Font(Carattere, 4), Brushes.Black)


            Dim Riga As Siberix.Report.Table.IRow = Table.AddRow
            Riga.Height = New FixedHeight(90)

            Dim Cella As Siberix.Report.Table.ICell = Riga.AddCell()
            ' The left cell holds a two-column table of due dates and amounts, each column 50
            ' wide.
            Cella.Width = New RelativeWidth(30)
            Cella.Borders.Top = New Border(Pens.Black)
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Bottom = New Border(Pens.Black)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top

            Dim CellaTable_1 As Siberix.Report.Table.ITable = Cella.AddTable
            Dim CellaTable_RigaTable_1 As Siberix.Report.Table.IRow = CellaTable_1.AddRow
            Dim CellaTable_CellaTable_1 As Siberix.Report.Table.ICell = CellaTable_RigaTable_1.AddCell
            CellaTable_CellaTable_1.Paddings.Vertical = 1
            CellaTable_CellaTable_1.Paddings.Horizontal = 1
            CellaTable_CellaTable_1.Width = New RelativeWidth(50)

            Dim CellaTable_Testo As Text.IText = CellaTable_CellaTable_1.AddText
            CellaTable_Testo.Alignment.Horizontal = Alignment.Left
            CellaTable_Testo.Style = StyleLittle
            CellaTable_Testo.AddContent(Language("germ_scadenze"))

            CellaTable_CellaTable_1 = CellaTable_RigaTable_1.AddCell
            CellaTable_CellaTable_1.Paddings.Vertical = 1
            CellaTable_CellaTable_1.Paddings.Horizontal = 1
            CellaTable_CellaTable_1.Width = New RelativeWidth(50)

            CellaTable_Testo = CellaTable_CellaTable_1.AddText
            CellaTable_Testo.Alignment.Horizontal = Alignment.Left
            CellaTable_Testo.Style = StyleLittle
            CellaTable_Testo.AddContent(Language("germ_importoscadenza"))

            Dim i As Integer = 1

            'RECUPERO IMPORTO PER CALCOLO SCADENZA GIà PAGATO
            If TestataFattura.Chiave > 0 Then
                ' Sums all advances of the invoice so the computed schedule covers only the amount
                ' still due.
                Dim Sql As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
                Dim cmd As New OdbcCommand(Sql, DBData)
                Dim Minus As Decimal = 0
                Dim Acconti As Object = cmd.ExecuteScalar()
                ' SUM over no rows returns NULL, which arrives as DBNull, so Minus stays 0 when
                ' there are no advances.
                If Not Acconti Is DBNull.Value Then
                    Minus = CType(Acconti, Decimal)
                End If


                'TABELLA INTERNA PER SCADENZE
                Dim Array_Scadenziario As ArrayList = FunzioniScadenziari.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, 0)
                ' Three sources are tried in order: stored invoice due dates, then entries from
                ' FunzioniScadenziari, then a schedule computed from the payment mode. Both stored
                ' lists are fetched before the choice is made.
                Dim Col_Scadenze As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                Dim ObjScadenzaFatturaVenditaNORIB As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = Nothing
                Dim ObjScadenzaAteco As PWKernel.FunzioniScadenziari.Scadenza = Nothing
                Dim Scadenza_InIva As PWKernel.FunzioniModalitaPagamento.Scadenza = Nothing

                If Col_Scadenze IsNot Nothing AndAlso Col_Scadenze.Count > 0 Then
                    For c As Integer = 0 To Col_Scadenze.Count - 1
                        CellaTable_RigaTable_1 = CellaTable_1.AddRow
                        ObjScadenzaFatturaVenditaNORIB = Col_Scadenze(c)

                        CellaTable_CellaTable_1 = CellaTable_RigaTable_1.AddCell()
                        CellaTable_CellaTable_1.Paddings.Vertical = 1
                        CellaTable_CellaTable_1.Paddings.Horizontal = 1
                        CellaTable_CellaTable_1.Width = New RelativeWidth(50)

                        CellaTable_Testo = CellaTable_CellaTable_1.AddText
                        CellaTable_Testo.Alignment.Horizontal = Alignment.Left
                        CellaTable_Testo.Style = StyleLittle
                        CellaTable_Testo.AddContent(Date.ParseExact(ObjScadenzaFatturaVenditaNORIB.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                        CellaTable_CellaTable_1 = CellaTable_RigaTable_1.AddCell()
                        CellaTable_CellaTable_1.Paddings.Vertical = 1
                        CellaTable_CellaTable_1.Paddings.Horizontal = 1
                        CellaTable_CellaTable_1.Width = New RelativeWidth(50)

                        CellaTable_Testo = CellaTable_CellaTable_1.AddText
                        CellaTable_Testo.Alignment.Horizontal = Alignment.Right
                        CellaTable_Testo.Style = StyleLittle
                        CellaTable_Testo.Paddings.Right = 3

                        ' A negative amount is shown as its absolute value, so -300 prints
                        ' "300.00"; the sign is not displayed.
                        If ObjScadenzaFatturaVenditaNORIB.Importo < 0 Then
                            CellaTable_Testo.AddContent(Decimal.Negate(ObjScadenzaFatturaVenditaNORIB.Importo).ToString("N" & NumeroDecimaliValori))
                        Else
                            CellaTable_Testo.AddContent(ObjScadenzaFatturaVenditaNORIB.Importo.ToString("N" & NumeroDecimaliValori))
                        End If


                    Next

                ElseIf Array_Scadenziario IsNot Nothing AndAlso Array_Scadenziario.Count <> 0 Then
                    'ABBIAMO TROVATO DELLE SCADENZE ATECO
                    For c As Integer = 0 To Array_Scadenziario.Count - 1
                        CellaTable_RigaTable_1 = CellaTable_1.AddRow
                        ObjScadenzaAteco = Array_Scadenziario(c)
                        CellaTable_CellaTable_1 = CellaTable_RigaTable_1.AddCell()
                        CellaTable_CellaTable_1.Paddings.Vertical = 1
                        CellaTable_CellaTable_1.Paddings.Horizontal = 1
                        CellaTable_CellaTable_1.Width = New RelativeWidth(50)

                        CellaTable_Testo = CellaTable_CellaTable_1.AddText
                        CellaTable_Testo.Alignment.Horizontal = Alignment.Left
                        CellaTable_Testo.Style = StyleLittle
                        ' The date is printed the same way whatever the sign of the amount.
                        If ObjScadenzaAteco.Importo < 0 Then
                            CellaTable_Testo.AddContent(Date.ParseExact(ObjScadenzaAteco.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        Else
                            CellaTable_Testo.AddContent(Date.ParseExact(ObjScadenzaAteco.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        End If

                        CellaTable_CellaTable_1 = CellaTable_RigaTable_1.AddCell()
                        CellaTable_CellaTable_1.Paddings.Vertical = 1
                        CellaTable_CellaTable_1.Paddings.Horizontal = 1
                        CellaTable_CellaTable_1.Width = New RelativeWidth(50)

                        CellaTable_Testo = CellaTable_CellaTable_1.AddText
                        CellaTable_Testo.Alignment.Horizontal = Alignment.Right
                        CellaTable_Testo.Style = StyleLittle
                        CellaTable_Testo.Paddings.Right = 3

                        If ObjScadenzaAteco.Importo < 0 Then
                            CellaTable_Testo.AddContent(Decimal.Negate(ObjScadenzaAteco.Importo).ToString("N" & NumeroDecimaliValori))
                        Else
                            CellaTable_Testo.AddContent(ObjScadenzaAteco.Importo.ToString("N" & NumeroDecimaliValori))
                        End If

                    Next
                Else

                    'STAMPO I DATI DELLE SCADENZE PER MODALITA' PAGAMENTO
                    Array_Scadenziario = FunzioniModalitaPagamento.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - Minus, TestataFattura.TotaleImposte, Intestatario.AttributiFinanziari, 0, 0)


                    ' The computed schedule uses the invoice date, payment mode, Totale minus
                    ' advances, TotaleImposte and the customer's financial attributes. For
                    ' example, Totale 1000 with 200 in advances passes 800.
                    If Array_Scadenziario IsNot Nothing AndAlso Array_Scadenziario.Count > 0 Then
                        For c As Integer = 0 To Array_Scadenziario.Count - 1
                            CellaTable_RigaTable_1 = CellaTable_1.AddRow
                            Scadenza_InIva = Array_Scadenziario(c)

                            CellaTable_CellaTable_1 = CellaTable_RigaTable_1.AddCell()
                            CellaTable_CellaTable_1.Paddings.Vertical = 1
                            CellaTable_CellaTable_1.Paddings.Horizontal = 1
                            CellaTable_CellaTable_1.Width = New RelativeWidth(50)

                            CellaTable_Testo = CellaTable_CellaTable_1.AddText
                            CellaTable_Testo.Alignment.Horizontal = Alignment.Left
                            CellaTable_Testo.Style = StyleLittle
                            CellaTable_Testo.AddContent(Date.ParseExact(Scadenza_InIva.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                            CellaTable_CellaTable_1 = CellaTable_RigaTable_1.AddCell()
                            CellaTable_CellaTable_1.Paddings.Vertical = 1
                            CellaTable_CellaTable_1.Paddings.Horizontal = 1
                            CellaTable_CellaTable_1.Width = New RelativeWidth(50)

                            CellaTable_Testo = CellaTable_CellaTable_1.AddText
                            CellaTable_Testo.Alignment.Horizontal = Alignment.Right
                            CellaTable_Testo.Paddings.Right = 3
                            CellaTable_Testo.Style = StyleLittle

                            ' Each computed instalment shows its rate plus its VAT, for example
                            ' 400 + 88 shown as "488.00".
                            CellaTable_Testo.AddContent((Scadenza_InIva.ValoreRata + Scadenza_InIva.ValoreIva).ToString("N" & NumeroDecimaliValori))

                        Next
                    End If
                End If
            End If


            Cella = Riga.AddCell()
            ' The VAT summary cell is added for every invoice, whatever the key.
            StampaCellaIva(DBData, Cella, TestataFattura)

            ' A positive key gets the full totals cell. Otherwise two empty bordered cells of 10
            ' and 15 are added. GeneraStampa rejects non-positive keys, so only a direct call to
            ' PDF reaches that branch.
            If TestataFattura.Chiave > 0 Then
                Cella = Riga.AddCell()
                StampaCellaTotale(Cella, TestataFattura)
            Else
                Cella = Riga.AddCell()
                Cella.Width = New RelativeWidth(10)
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                Cella.Borders.Bottom = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Top

                CellaTable_Testo = Cella.AddText
                CellaTable_Testo.Alignment.Horizontal = Alignment.Right
                CellaTable_Testo.Style = StyleBold
                CellaTable_Testo.AddContent(" ")

                Cella = Riga.AddCell()
                Cella.Width = New RelativeWidth(15)
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Borders.Bottom = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Top

                CellaTable_Testo = Cella.AddText
                CellaTable_Testo.Alignment.Horizontal = Alignment.Center
                CellaTable_Testo.Style = StyleBold
                CellaTable_Testo.AddContent(" ")

            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Prints the DDT block below grouped lines. It shows a heading, then for each recipient key a
    ''' line with code, name and any CIG/CUP, then one row per date with its reference text.
    ''' </summary>
    Private Sub PDF_Body_Dati_DDTAssociate(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ListaIndirizzo_DDT As SortedList)

        Try

            Dim StyleRiferimentoDDT As New Siberix.Report.Text.Style(New Font(Carattere, 8, FontStyle.Bold), Brushes.Black)
            Dim StyleDescrizioneDDT As New Siberix.Report.Text.Style(New Font(Carattere, 7), Brushes.Black)
            Dim StyleNumeroFattureDaAccompagnare As New Siberix.Report.Text.Style(New Font(Carattere, 8), Brushes.Black)

            ' The block is a single full-width cell with only side borders, so no column lines
            ' pass through it.
            Dim Riga As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim Cella As Siberix.Report.Table.ICell = Riga.AddCell
            Cella.Width = New RelativeWidth(100)
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top

            Dim Table As Siberix.Report.Table.ITable = Cella.AddTable
            Table.Borders.Top = New Border(Pens.Black)

            Dim Riga_Table As Siberix.Report.Table.IRow = Table.AddRow
            Dim Cella_Table As Siberix.Report.Table.ICell = Riga_Table.AddCell

            Cella_Table.Paddings.Top = 20
            Cella_Table.Paddings.Bottom = 5

            Dim Testo As Siberix.Report.Text.IText = Cella_Table.AddText
            Testo.Style = StyleRiferimentoDDT
            Testo.AddContent(Language("germ_bloccoddtassociate") & Environment.NewLine)


            ' The outer SortedList is walked in key order. Each key identifies a recipient and
            ' each value is a SortedList of that recipient's DDT references.
            Dim Enumeratore As IDictionaryEnumerator = ListaIndirizzo_DDT.GetEnumerator()
            While Enumeratore.MoveNext()

                Dim KeyValue As DictionaryEntry = Enumeratore.Current

                Dim RiferimentiDDT As String = ""

                Riga_Table = Table.AddRow
                Cella_Table = Riga_Table.AddCell
                Cella_Table.Paddings.Vertical = 1
                Cella_Table.Paddings.Horizontal = 1
                Cella_Table.Width = New RelativeWidth(100)

                Testo = Cella_Table.AddText
                Testo.Style = StyleNumeroFattureDaAccompagnare
                Testo.Alignment.Horizontal = Alignment.Left

                'RECUPERO DEI DATI DELL'INTESTATARIO DAL KEY VALUE. SE Inizia per "I-" allora devo cercare l'anagrafica in base ad un indirizzo, altrimenti è un conto cliente
                Dim Indirizzo As New PWKernel.FunzioniElementi.AnagraficaIndirizzo
                Dim IntestatarioFattura As New PWKernel.FunzioniElementi.AnagraficaElementi
                ' A key starting with "I-" holds an address key: the address is loaded first, and
                ' its Elemento gives the recipient record. Otherwise the first two characters are
                ' also removed and the rest is used as the element code. CInt throws if the rest
                ' of an "I-" key is not numeric.
                If KeyValue.Key.ToString.StartsWith("I-") Then
                    ' DictionaryEntry is a structure, so assigning Key changes only this local
                    ' copy, not the list being enumerated.
                    KeyValue.Key = KeyValue.Key.ToString.Remove(0, 2)
                    Indirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CInt(KeyValue.Key.ToString))
                    'RECUPERO i DATI DELL'INTESTATARIO DELLA FATTURA
                    IntestatarioFattura = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Indirizzo.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunIndirizzo)
                    ' An unknown recipient throws into the Catch, which ends the whole DDT block
                    ' at that point.
                    If IntestatarioFattura.Codice = "" Then Throw New Exception("er_prelevaAnagraficaElemento_" & Indirizzo.Elemento)
                Else
                    KeyValue.Key = KeyValue.Key.ToString.Remove(0, 2)
                    IntestatarioFattura = FunzioniElementi.PrelevaAnagraficaElementi(DBData, KeyValue.Key, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunIndirizzo)
                    If IntestatarioFattura.Codice = "" Then Throw New Exception("er_prelevaAnagraficaElemento_" & KeyValue.Key.ToString)
                End If

                Dim RiferimentoIntestatario As String = ""
                If (IntestatarioFattura.Codice & "").Trim <> "" Then
                    RiferimentoIntestatario = Environment.NewLine & IntestatarioFattura.Codice & " - " & IntestatarioFattura.RagioneSociale

                    ' CIG and CUP are appended only when non-empty: both values together, CIG
                    ' alone or CUP alone; with neither, only code and name are shown.
                    If IntestatarioFattura.AttributiFinanziari.Cig <> "" AndAlso IntestatarioFattura.AttributiFinanziari.Cup <> "" Then
                        RiferimentoIntestatario &= " - CIG: " & IntestatarioFattura.AttributiFinanziari.Cig & " - CUP: " & IntestatarioFattura.AttributiFinanziari.Cup
                    ElseIf IntestatarioFattura.AttributiFinanziari.Cig <> "" AndAlso IntestatarioFattura.AttributiFinanziari.Cup = "" Then
                        RiferimentoIntestatario = RiferimentoIntestatario & " - CIG: " & IntestatarioFattura.AttributiFinanziari.Cig
                    ElseIf IntestatarioFattura.AttributiFinanziari.Cig = "" AndAlso IntestatarioFattura.AttributiFinanziari.Cup <> "" Then
                        RiferimentoIntestatario &= " - CUP: " & IntestatarioFattura.AttributiFinanziari.Cup
                    End If
                    Testo.AddContent(RiferimentoIntestatario)
                End If


                'RECUPERO I DATI DEL DDT, DAL KEY VALUE. IL KEY VALUE CONTIENE I DATI DEL DDT, ANACHE SE SONO PIù DI UNO

                Dim ListaDDT As New SortedList
                ' The inner list's keys are yyyyMMdd strings. SortedList orders them as text,
                ' which for this format is chronological order.
                ListaDDT = KeyValue.Value

                Dim Enumeratore_RIFERIMENTI As IDictionaryEnumerator = ListaDDT.GetEnumerator

                While Enumeratore_RIFERIMENTI.MoveNext()

                    Dim Riferimento As DictionaryEntry = Enumeratore_RIFERIMENTI.Current

                    ' The key is shown as dd/MM/yyyy in a 10-wide cell. The entry's value, as
                    ' text, goes in the 90-wide cell beside it.
                    RiferimentiDDT = Date.ParseExact(Riferimento.Key, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

                    Riga_Table = Table.AddRow
                    Cella_Table = Riga_Table.AddCell()
                    Cella_Table.Paddings.Vertical = 1
                    Cella_Table.Paddings.Horizontal = 1
                    Cella_Table.Width = New RelativeWidth(10)

                    Testo = Cella_Table.AddText
                    Testo.Style = StyleDescrizioneDDT
                    Testo.Alignment.Horizontal = Alignment.Left

                    Testo.AddContent(RiferimentiDDT)

                    Cella_Table = Riga_Table.AddCell()
                    Cella_Table.Paddings.Vertical = 1
                    Cella_Table.Paddings.Horizontal = 1
                    Cella_Table.Width = New RelativeWidth(90)

                    Testo = Cella_Table.AddText
                    Testo.Style = StyleDescrizioneDDT
                    Testo.Alignment.Horizontal = Alignment.Left
                    Testo.Alignment.Vertical = Alignment.Middle

                    Testo.AddContent(Riferimento.Value.ToString())

                End While

            End While


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Grouped counterpart of PDF_Body_DatiDoc_RigheDoc_Dati. Header and footer notes, advances and
    ''' the closing row are printed the same way, but lines come pre-merged and are drawn by
    ''' StampaRigaProdotto with no DDT reference rows.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_AssociaRigheUguali(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)

        Try

            Dim Stile As New Siberix.Report.Text.Style(New Font(Carattere, 7), Brushes.Black)

            Dim Riga As Siberix.Report.Table.IRow = Nothing
            Dim Cella As Siberix.Report.Table.ICell = Nothing
            Dim Testo As Siberix.Report.Text.IText = Nothing

            ' The same TESTATA/FONDO and FATTURA filtering as the ungrouped printer is applied to
            ' the invoice notes.
            Dim Col_Note As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.DatiTestNoteForm)

            For Each Nota As PWKernel.FunzioniCommenti.Nota In Col_Note
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" Then
                    If (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then

                        Riga = Table.AddRow
                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(13)

                        Cella = Riga.AddCell
                        Cella.Width = New RelativeWidth(37)
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Testo = Cella.AddText
                        Testo.Alignment.Horizontal = Alignment.Left
                        Testo.Style = Stile
                        Testo.AddContent(Nota.Nota)


                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(5)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(10)
                        Cella.Borders.Right = New Border(Pens.Black)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(5)
                        Cella.Borders.Right = New Border(Pens.Black)

                    End If
                End If
            Next


            ' Lines come ordered by product, price, VAT and discount, so equal lines are adjacent
            ' when RicalcolaRigheConRaggruppamento merges them.
            Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVenditaOrdinatePerProdottoPrezzoIvaSconto(DBData, TestataFattura.Chiave)
            ListaRighe = FunzioniFattureVendita.RicalcolaRigheConRaggruppamento(ListaRighe, TestataFattura)
            ' A Nothing result throws into the Catch. The header notes already added stay, but the
            ' lines, footer notes, advances and closing row are not printed.
            If ListaRighe Is Nothing Then Throw New Exception("er_RicalcolaRigheConRaggruppamento")

            For Each Riga_Fattura As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe
                ' Only entries with a positive key are printed.
                If Riga_Fattura.Chiave > 0 Then
                    StampaRigaProdotto(DBData, Table, Riga_Fattura, ElencoImponibili, ObjCausale)
                End If
            Next

            For Each Nota As PWKernel.FunzioniCommenti.Nota In Col_Note
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" Then
                    If (Nota.CampiCodice("FATTURA") & "").ToString.ToLower.Trim = "true" Then

                        Riga = Table.AddRow
                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(13)

                        Cella = Riga.AddCell
                        Cella.Width = New RelativeWidth(37)
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle

                        Testo = Cella.AddText
                        Testo.Alignment.Horizontal = Alignment.Left
                        Testo.Style = Stile
                        Testo.AddContent(Nota.Nota)


                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(5)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell()
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(5)

                    End If
                End If
            Next


            '********************** RIGA ACCONTI PREDEFINITO *********************************'
            Dim Sql_Acconti As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            ' The same advances query and row text as the ungrouped printer.
            Dim Cmd_Acconti As New Odbc.OdbcCommand(Sql_Acconti, DBData)
            Dim Da_DataAdapter_Acconti As New Odbc.OdbcDataAdapter(Cmd_Acconti)
            Dim Dt_Acconti As New DataTable
            Da_DataAdapter_Acconti.Fill(Dt_Acconti)

            For Each Riga_Acconto In Dt_Acconti.Rows

                Riga = Table.AddRow

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Left = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(13)


                Cella = Riga.AddCell
                Cella.Width = New RelativeWidth(37)
                Cella.Borders.Left = New Border(Pens.Black)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Left
                Testo.Style = Stile
                Testo.AddContent("Già pagato con acconto in data " & Date.ParseExact(Riga_Acconto("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString(("dd/MM/yyyy")) & "  " & Decimal.Parse(Riga_Acconto("VALORE")).ToString("N" & NumeroDecimaliValori))


                Cella = Riga.AddCell()
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(5)

                Cella = Riga.AddCell()
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)

                Cella = Riga.AddCell()
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)

                Cella = Riga.AddCell()
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)

                Cella = Riga.AddCell()
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New RelativeWidth(10)

                Cella = Riga.AddCell()
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New RelativeWidth(5)


            Next

            ' A blank closing row keeps the column borders running down to the row added by the
            ' caller.
            Riga = Table.AddRow

            Cella = Riga.AddCell
            Cella.Paddings.Vertical = 3
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(13)

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(37)
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = Stile
            Testo.AddContent("")


            Cella = Riga.AddCell()
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(5)

            Cella = Riga.AddCell()
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(10)

            Cella = Riga.AddCell()
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(10)

            Cella = Riga.AddCell()
            Cella.Paddings.Vertical = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(10)

            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Width = New RelativeWidth(10)

            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Width = New RelativeWidth(5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when product, price, VAT code, ScontoNC, Sconto1 to Sconto9, line type and
    ''' Omaggio are all equal. The first difference returns False.
    ''' </summary>
    Private Function ProdottoUgualeAlPrecedente(RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, OldRigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura) As Boolean
        Try

            'LA RIGA FATTURA SARà UGUALE A QUELLA PRECEDENTE SE
            'PRODOTTO, PREZZO, IVA, SCONTI 1-2-3, TIPORIGA e OMAGGIO SONO UGUALI
            If RigaFattura.Prodotto <> OldRigaFattura.Prodotto Then
                Return False
            End If
            If RigaFattura.Prezzo <> OldRigaFattura.Prezzo Then
                Return False
            End If
            If RigaFattura.CodiceIva <> OldRigaFattura.CodiceIva Then
                Return False
            End If
            ' ScontoNC and Sconto4 to Sconto9 are compared too, although the printed discount
            ' column shows only Sconto1 to Sconto3.
            If RigaFattura.ScontoNC <> OldRigaFattura.ScontoNC Then
                Return False
            End If
            If RigaFattura.Sconto1 <> OldRigaFattura.Sconto1 Then
                Return False
            End If
            If RigaFattura.Sconto2 <> OldRigaFattura.Sconto2 Then
                Return False
            End If
            If RigaFattura.Sconto3 <> OldRigaFattura.Sconto3 Then
                Return False
            End If
            If RigaFattura.Sconto4 <> OldRigaFattura.Sconto4 Then
                Return False
            End If
            If RigaFattura.Sconto5 <> OldRigaFattura.Sconto5 Then
                Return False
            End If
            If RigaFattura.Sconto6 <> OldRigaFattura.Sconto6 Then
                Return False
            End If
            If RigaFattura.Sconto7 <> OldRigaFattura.Sconto7 Then
                Return False
            End If
            If RigaFattura.Sconto8 <> OldRigaFattura.Sconto8 Then
                Return False
            End If
            If RigaFattura.Sconto9 <> OldRigaFattura.Sconto9 Then
                Return False
            End If
            If RigaFattura.TipoRiga <> OldRigaFattura.TipoRiga Then
                Return False
            End If
            If RigaFattura.Omaggio <> OldRigaFattura.Omaggio Then
                Return False
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An exception during comparison is logged and the lines are treated as different.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prints one merged line with the same eight columns and display rules as the ungrouped
    ''' printer, then its components if it is an Articolo, then its flagged notes.
    ''' </summary>
    Private Sub StampaRigaProdotto(ByVal DBData As OdbcConnection, ByVal Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, ByRef ElencoImponibili As Hashtable, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)


        Try

            Dim Stile As New Siberix.Report.Text.Style(New Font(Carattere, 7), Brushes.Black)

            Dim Descrizione_Prodotto As String = RigaFattura.DescrizioneProdotto

            Dim Riga As Siberix.Report.Table.IRow = Table.AddRow

            Dim Cella As Siberix.Report.Table.ICell = Riga.AddCell
            Dim Testo As Siberix.Report.Text.IText = Cella.AddText

            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(13)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = Stile
            Testo.AddContent(RigaFattura.Prodotto)

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(37)
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle

            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = Stile
            Testo.AddContent(Descrizione_Prodotto)


            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(5)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle

            Testo = Cella.AddText

            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = Stile
            If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento_TableAssociated Then
                Testo.AddContent(RigaFattura.UnitaMisura)
            End If


            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle

            ' The quantity rule matches the ungrouped printer: above zero and a Ricambio,
            ' WagesCost or Commento_TableAssociated line; otherwise the cell stays empty.
            If RigaFattura.Quantita > 0 AndAlso (RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Ricambio OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.WagesCost OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento_TableAssociated) Then

                Testo = Cella.AddText

                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = Stile
                Testo.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))

            End If

            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle

            Testo = Cella.AddText

            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = Stile
            If RigaFattura.Prezzo <> 0 Then
                Testo.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
            End If

            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle


            Testo = Cella.AddText

            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = Stile
            ' Only the first three discounts are listed, comma-separated with "%". For example, 10
            ' and 5 give "10.00%,5.00%" with two decimals.
            Dim DescSco As String = ""
            If RigaFattura.Sconto1 <> 0 Then DescSco &= RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
            If RigaFattura.Sconto2 <> 0 Then DescSco &= If(DescSco = "", "", ",") & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
            If RigaFattura.Sconto3 <> 0 Then DescSco &= If(DescSco = "", "", ",") & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
            Testo.AddContent(DescSco)


            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(10)
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle

            Testo = Cella.AddText

            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = Stile

            ' Commento_TableAssociated lines and zero prices leave the amount blank.
            ' InvertiImportoImposta prints zero, Omaggio prints its label, and otherwise VaTot is
            ' rounded to 2 places before formatting.
            If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento_TableAssociated Then
                If RigaFattura.Prezzo <> 0 Then
                    If ObjCausale.InvertiImportoImposta Then
                        Testo.AddContent(Math.Round(0D, 2).ToString("N" & NumeroDecimaliValori))
                    Else
                        If RigaFattura.Omaggio Then
                            Testo.AddContent(Language("omaggio"))
                        Else
                            Testo.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N" & NumeroDecimaliValori))
                        End If

                    End If
                End If
            End If

            Cella = Riga.AddCell()
            Cella.Width = New RelativeWidth(5)
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle

            Testo = Cella.AddText

            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = Stile

            Dim Desc_Iva As String = ""
            ' The VAT column shows ESENZIONE from an_assogiva when it is non-blank, otherwise the
            ' raw code.
            If (RigaFattura.CodiceIva & "").Trim <> "" Then Desc_Iva = Utility.GetCodeValue(DBData, "an_assogiva", RigaFattura.CodiceIva, "CODICE", "ESENZIONE")
            If (Desc_Iva & "").ToString.Trim <> "" Then
                Testo.AddContent(Desc_Iva)
            Else
                Testo.AddContent(RigaFattura.CodiceIva)
            End If

            If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then
                PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, RigaFattura)
            End If

            PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Fills the 40-wide VAT summary cell. It has a heading row, one row per tax code with
    ''' description, taxable amount and tax, blank padding rows, and a totals row with top borders
    ''' over the two amounts.
    ''' </summary>
    Private Sub StampaCellaIva(ByRef DBData As OdbcConnection, ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)

        Try

            Dim StyleBold As New Text.Style(New Font(Carattere, 8, FontStyle.Bold), Brushes.Black)
            Dim StyleBoldLittle As New Text.Style(New Font(Carattere, 7, FontStyle.Bold), Brushes.Black)
            Dim StyleLittle As New Text.Style(New Font(Carattere, 7), Brushes.Black)

            Cell.Width = New RelativeWidth(40)
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top

            ' Inner columns are 35/28/9/28; the 9-wide column holds only a space and separates the
            ' two amounts.
            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable
            Dim RigaTable As Siberix.Report.Table.IRow = Table.AddRow

            Dim CellTable As Siberix.Report.Table.ICell = RigaTable.AddCell
            CellTable.Paddings.Vertical = 1
            CellTable.Paddings.Horizontal = 1
            CellTable.Width = New RelativeWidth(35)

            Dim Testo As Text.IText = CellTable.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StyleLittle
            Testo.AddContent(Language("germ_iva"))

            CellTable = RigaTable.AddCell
            CellTable.Paddings.Vertical = 1
            CellTable.Paddings.Horizontal = 1
            CellTable.Width = New RelativeWidth(28)

            Testo = CellTable.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleLittle
            Testo.AddContent(Language("germ_imponibile"))


            CellTable = RigaTable.AddCell
            CellTable.Paddings.Vertical = 1
            CellTable.Paddings.Horizontal = 1
            CellTable.Width = New RelativeWidth(9)

            Testo = CellTable.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleLittle
            Testo.AddContent(" ")

            CellTable = RigaTable.AddCell
            CellTable.Paddings.Vertical = 1
            CellTable.Paddings.Horizontal = 1
            CellTable.Width = New RelativeWidth(28)

            Testo = CellTable.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StyleLittle
            Testo.AddContent(Language("germ_imposta"))

            ' Counts the tax rows printed, for the padding below.
            Dim Contatore As Integer = 0



            Dim TotaleImponibile As Decimal = 0
            Dim TotaleImposta As Decimal = 0
            'RECUPERO I DATI DEL ASSOGGETTAMENTO FISCALE DALLA COLLEZIONE DELL'IVA
            Dim Array_Iva As ArrayList = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBData, TestataFattura.Chiave)
            ' Rows come from RecuperaListaCoGeImposteFat. With none, only the heading, padding and
            ' a zero totals row appear.
            If Array_Iva IsNot Nothing AndAlso Array_Iva.Count > 0 Then
                Dim ObjAssoggetamento As New PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale
                For Each Riga_Iva As PWKernel.FunzioniFattureVendita.CoGeImposteFat In Array_Iva
                    'Recupero i dati del' assogettamento fiscale
                    ObjAssoggetamento = FunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DBData, Riga_Iva.CodIva)
                    ' An unknown tax code throws into the Catch, which logs under the fixed user
                    ' "PWNET". The rows printed so far stay, and no totals row is added.
                    If (ObjAssoggetamento.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & Riga_Iva.CodIva)

                    Contatore = Contatore + 1
                    RigaTable = Table.AddRow

                    CellTable = RigaTable.AddCell
                    CellTable.Paddings.Vertical = 1
                    CellTable.Paddings.Horizontal = 1
                    CellTable.Width = New RelativeWidth(35)

                    Testo = CellTable.AddText
                    Testo.Alignment.Horizontal = Alignment.Left
                    Testo.Style = StyleLittle
                    If (ObjAssoggetamento.DescrizioneAggiuntiva & "").Trim <> "" Then
                        ' With an additional description, the cell shows "code - extra" and, on a
                        ' second line via <br> rich content, the main description. Otherwise it
                        ' shows "code - description" as plain text.
                        Testo.AddRichContent((ObjAssoggetamento.Codice & "").Trim & " - " & (ObjAssoggetamento.DescrizioneAggiuntiva & "").Trim & "<br>" & (ObjAssoggetamento.Descrizione & "").Trim)
                    Else
                        Testo.AddContent((ObjAssoggetamento.Codice & "").Trim & " - " & (ObjAssoggetamento.Descrizione & "").Trim)
                    End If

                    CellTable = RigaTable.AddCell
                    CellTable.Paddings.Vertical = 1
                    CellTable.Paddings.Horizontal = 1
                    CellTable.Width = New RelativeWidth(28)

                    Testo = CellTable.AddText
                    Testo.Alignment.Horizontal = Alignment.Right
                    Testo.Style = StyleLittle
                    Testo.AddContent(Riga_Iva.Importo.ToString("N" & NumeroDecimaliValori))
                    ' The totals are accumulated from the printed rows, not taken from the header.
                    ' For example, rows 1000/220 and 500/0 give 1500 and 220.
                    TotaleImponibile = TotaleImponibile + Riga_Iva.Importo

                    CellTable = RigaTable.AddCell
                    CellTable.Paddings.Vertical = 1
                    CellTable.Paddings.Horizontal = 1
                    CellTable.Width = New RelativeWidth(9)

                    Testo = CellTable.AddText
                    Testo.Alignment.Horizontal = Alignment.Left
                    Testo.Style = StyleLittle
                    Testo.AddContent(" ")

                    CellTable = RigaTable.AddCell
                    CellTable.Paddings.Vertical = 1
                    CellTable.Paddings.Horizontal = 1
                    CellTable.Width = New RelativeWidth(28)

                    Testo = CellTable.AddText
                    Testo.Alignment.Horizontal = Alignment.Right
                    Testo.Style = StyleLittle
                    Testo.AddContent(Riga_Iva.Imposta.ToString("N" & NumeroDecimaliValori))
                    TotaleImposta = TotaleImposta + Riga_Iva.Imposta

                Next
            End If

            If Contatore < 3 Then
                ' The loop runs from Contatore up to 3 inclusive. With 0 rows it adds 4 blank
                ' lines, with 1 it adds 3, with 2 it adds 2, and with 3 or more the loop is
                ' skipped.
                For conta As Integer = Contatore To 3
                    RigaTable = Table.AddRow
                    CellTable = RigaTable.AddCell
                    CellTable.Paddings.Vertical = 1
                    CellTable.Paddings.Horizontal = 1
                    CellTable.Width = New RelativeWidth(100)

                    Testo = CellTable.AddText
                    Testo.Alignment.Horizontal = Alignment.Left
                    Testo.Style = StyleLittle
                    Testo.AddContent(" ")
                Next

            End If

            ' The totals row uses the "totale" label directly, and it throws if the dictionary
            ' lacks that key.
            RigaTable = Table.AddRow

            CellTable = RigaTable.AddCell
            CellTable.Paddings.Vertical = 1
            CellTable.Paddings.Horizontal = 1
            CellTable.Width = New RelativeWidth(35)

            Testo = CellTable.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StyleLittle
            Testo.AddContent(Language("totale"))


            CellTable = RigaTable.AddCell
            CellTable.Paddings.Vertical = 1
            CellTable.Paddings.Horizontal = 1
            CellTable.Width = New RelativeWidth(28)
            CellTable.Borders.Top = New Border(Pens.Black)

            Testo = CellTable.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleLittle
            Testo.AddContent(TotaleImponibile.ToString("N" & NumeroDecimaliValori))

            CellTable = RigaTable.AddCell
            CellTable.Paddings.Vertical = 1
            CellTable.Paddings.Horizontal = 1
            CellTable.Width = New RelativeWidth(9)

            Testo = CellTable.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleLittle
            Testo.AddContent(" ")


            CellTable = RigaTable.AddCell
            CellTable.Paddings.Vertical = 1
            CellTable.Paddings.Horizontal = 1
            CellTable.Width = New RelativeWidth(28)
            CellTable.Borders.Top = New Border(Pens.Black)

            Testo = CellTable.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleLittle
            Testo.AddContent(TotaleImposta.ToString("N" & NumeroDecimaliValori))

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")

        End Try

    End Sub

    ''' <summary>
    ''' Fills the 30-wide totals cell as label/currency/amount rows with widths 40/15/45. The rows
    ''' are taxable total, payment discount, total tax, withholding when present, a spacer and the
    ''' bold grand total.
    ''' </summary>
    Private Sub StampaCellaTotale(ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim StyleBold As New Text.Style(New Font(Carattere, 8, FontStyle.Bold), Brushes.Black)
            Dim StyleBoldLittle As New Text.Style(New Font(Carattere, 7, FontStyle.Bold), Brushes.Black)
            Dim StyleLittle As New Text.Style(New Font(Carattere, 7), Brushes.Black)
            Dim StyleNormale As New Text.Style(New Font(Carattere, 8), Brushes.Black)

            ' This cell gets borders on all sides, unlike the due-date and VAT cells, which leave
            ' out the right border.
            Cell.Width = New RelativeWidth(30)
            Cell.Borders.All = New Border(Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top

            Dim Tabella As Siberix.Report.Table.ITable = Cell.AddTable
            Dim Riga_Tabella As Siberix.Report.Table.IRow = Tabella.AddRow

            Dim Cella_Tabella As Siberix.Report.Table.ICell = Riga_Tabella.AddCell()
            Cella_Tabella.Width = New RelativeWidth(40)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top

            Dim Testo As Text.IText = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleNormale
            ' Each label here falls back to its key without the "germ_" prefix, so a missing label
            ' prints text such as "totaleimponibile" instead of throwing.
            If Language.ContainsKey("germ_totaleimponibile") Then
                Testo.AddContent(Language("germ_totaleimponibile"))
            Else
                Testo.AddContent("totaleimponibile")
            End If
            Testo.AddContent(": ")

            Cella_Tabella = Riga_Tabella.AddCell
            Cella_Tabella.Width = New RelativeWidth(15)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top

            Testo = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleNormale
            Testo.AddContent(TestataFattura.Valuta)

            Cella_Tabella = Riga_Tabella.AddCell
            Cella_Tabella.Width = New RelativeWidth(45)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top

            Testo = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleNormale
            ' TestataFattura.Totale is shown as the taxable total and is also the base of the
            ' grand total below.
            Testo.AddContent((Decimal.Parse(TestataFattura.Totale)).ToString("N" & NumeroDecimaliValori))

            Riga_Tabella = Tabella.AddRow
            Cella_Tabella = Riga_Tabella.AddCell
            Cella_Tabella.Width = New RelativeWidth(40)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top


            Testo = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleNormale
            If Language.ContainsKey("germ_scontopagamento") Then
                Testo.AddContent(Language("germ_scontopagamento"))
            Else
                Testo.AddContent("scontopagamento")
            End If
            ' A non-zero payment-discount percentage is shown with no decimals before the colon;
            ' for example, 2 shows " 2%".
            If TestataFattura.ScontoPagamento <> 0 Then Testo.AddContent(" " & TestataFattura.ScontoPagamento.ToString("N0") & "%")
            Testo.AddContent(": ")

            Cella_Tabella = Riga_Tabella.AddCell
            Cella_Tabella.Width = New RelativeWidth(15)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top

            Testo = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleNormale
            Testo.AddContent(TestataFattura.Valuta)

            Cella_Tabella = Riga_Tabella.AddCell
            Cella_Tabella.Width = New RelativeWidth(45)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top

            Testo = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleNormale
            ' The payment discount always gets a leading "-", so a zero discount shows "-0.00".
            Testo.AddContent("-" & (Decimal.Parse(TestataFattura.vaScontoPag)).ToString("N" & NumeroDecimaliValori))

            Riga_Tabella = Tabella.AddRow
            Cella_Tabella = Riga_Tabella.AddCell
            Cella_Tabella.Width = New RelativeWidth(40)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top

            Testo = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleNormale
            If Language.ContainsKey("germ_totaleimposta") Then
                Testo.AddContent(Language("germ_totaleimposta"))
            Else
                Testo.AddContent("totaleimposta")
            End If
            Testo.AddContent(": ")

            Cella_Tabella = Riga_Tabella.AddCell
            Cella_Tabella.Width = New RelativeWidth(15)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top
            Testo = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleNormale
            Testo.AddContent(TestataFattura.Valuta)

            Cella_Tabella = Riga_Tabella.AddCell
            Cella_Tabella.Width = New RelativeWidth(45)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top
            Testo = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleNormale
            Testo.AddContent((Decimal.Parse(TestataFattura.TotaleImposte)).ToString("N" & NumeroDecimaliValori))

            ' The withholding row is added only for a non-zero TotRitenuta, so the cell has one
            ' row fewer when there is none.
            If TestataFattura.TotRitenuta <> 0 Then
                Riga_Tabella = Tabella.AddRow
                Cella_Tabella = Riga_Tabella.AddCell
                Cella_Tabella.Width = New RelativeWidth(40)
                Cella_Tabella.Paddings.Vertical = 1
                Cella_Tabella.Paddings.Horizontal = 1
                Cella_Tabella.Alignment.Vertical = Alignment.Top

                Testo = Cella_Tabella.AddText
                Testo.Alignment.Horizontal = Alignment.Left
                Testo.Style = StyleNormale
                If Language.ContainsKey("germ_totaleritenute") Then
                    Testo.AddContent(Language("germ_totaleritenute"))
                Else
                    Testo.AddContent("totaleritenute")
                End If
                Testo.AddContent(": ")

                Cella_Tabella = Riga_Tabella.AddCell
                Cella_Tabella.Width = New RelativeWidth(15)
                Cella_Tabella.Paddings.Vertical = 1
                Cella_Tabella.Paddings.Horizontal = 1
                Cella_Tabella.Alignment.Vertical = Alignment.Top
                Testo = Cella_Tabella.AddText
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = StyleNormale
                Testo.AddContent(TestataFattura.Valuta)

                Cella_Tabella = Riga_Tabella.AddCell
                Cella_Tabella.Width = New RelativeWidth(45)
                Cella_Tabella.Paddings.Vertical = 1
                Cella_Tabella.Paddings.Horizontal = 1
                Cella_Tabella.Alignment.Vertical = Alignment.Top
                Testo = Cella_Tabella.AddText
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = StyleNormale
                Testo.AddContent((TestataFattura.TotRitenuta).ToString("N" & NumeroDecimaliValori))
            End If

            ' An unstyled single-cell spacer row separates the partial totals from the grand
            ' total.
            Riga_Tabella = Tabella.AddRow
            Cella_Tabella = Riga_Tabella.AddCell

            Testo = Cella_Tabella.AddText
            Testo.Style = StyleNormale
            Testo.AddContent(" ")

            Riga_Tabella = Tabella.AddRow
            Cella_Tabella = Riga_Tabella.AddCell
            Cella_Tabella.Width = New RelativeWidth(40)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top

            Testo = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleBold
            If Language.ContainsKey("totale") Then
                Testo.AddContent(Language("totale"))
            Else
                Testo.AddContent("totale")
            End If

            Testo.AddContent(": ")

            Cella_Tabella = Riga_Tabella.AddCell
            Cella_Tabella.Width = New RelativeWidth(15)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top

            Testo = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleBold
            Testo.AddContent(TestataFattura.Valuta)

            Cella_Tabella = Riga_Tabella.AddCell
            Cella_Tabella.Width = New RelativeWidth(45)
            Cella_Tabella.Paddings.Vertical = 1
            Cella_Tabella.Paddings.Horizontal = 1
            Cella_Tabella.Alignment.Vertical = Alignment.Top

            Testo = Cella_Tabella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleBold
            ' The grand total is Totale plus TotaleImposte minus vaScontoPag minus TotRitenuta.
            ' For example, 1000 + 220 − 20 − 0 gives 1200.
            Testo.AddContent((Decimal.Parse(TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag - TestataFattura.TotRitenuta)).ToString("N" & NumeroDecimaliValori))
        Catch ex As Exception
            ' Errors are logged under the fixed user "PWNET", and the rows already built stay in
            ' the cell.
            Utility.LogRecord(ex, "PWNET")

        End Try


    End Sub

    ''' <summary>
    ''' Groups a VAT description with its taxable amount and its tax amount.
    ''' </summary>
    Private Structure DescIvaImponibileImposto
        Dim Desc As String
        Dim Imponibile As Decimal
        Dim Imposta As Decimal
    End Structure

End Class
