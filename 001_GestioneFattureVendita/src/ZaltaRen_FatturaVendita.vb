' Turns one stored sales document into a PDF file and returns its path after Utility.CryptData.
' GeneraStampa opens the company connection, loads the English labels into Language and reads the
' invoice header; PDF then lays out a single A4 section with a repeating page header, a
' page-number footer and one body table. The body is built in a fixed order: the document data
' block, then the lines table, whose passes add a VAT base per code into one shared Hashtable,
' then the totals row, which reads that Hashtable back to work out tax, due dates and the grand
' total. The connection and Language belong to one GeneraStampa call, and every section method
' depends on both.
Imports PWKernel
Imports TelnoVan

''' <summary>
''' Builds the PDF of one sales document: invoice, credit note or pre-invoice. Each section method
''' catches and logs its own exceptions, so a failure in one part leaves that part short or empty
''' while the rest of the page is still produced and published.
''' </summary>
Public Class ZaltaRen_FatturaVendita
    ''' <summary>
    ''' Login supplies both connection strings, the user name written with every log entry, the
    ''' company code used in the bank filter and the company currency passed to conversions. It is
    ''' assigned only in the constructor and is never changed afterwards, so one instance always
    ''' prints for the same user and company.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Utility is built from Login once and shared by all methods for code lookups, dictionaries,
    ''' paths, currency conversion and logging. Every catch block logs through it, so it must be set
    ''' before any section method runs, which the constructor guarantees by creating it second.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Language stays Nothing until GeneraStampa loads it. The section methods call ContainsKey on
    ''' it with no Nothing check, so they can only run from inside GeneraStampa after that load;
    ''' called any other way, the first label lookup would throw and be logged by that method's
    ''' catch.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' IndirizzoDictionary is handed unchanged to Utility.GetDictionary as the dictionary location
    ''' each time a document is printed; the constructor does not read the dictionary itself.
    ''' </summary>
    Private IndirizzoDictionary As String
    ''' <summary>
    ''' Both kernel helpers are created once per instance from Login and reused for every document.
    ''' FunzioniFattureVendita reads the header, the notes, the lines, the regrouping and the stored
    ''' due dates; FunzioniElementi reads customers, addresses, contacts and exemption declarations.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniElementi As PWKernel.FunzioniElementi
    ''' <summary>
    ''' These counts feed standard numeric formats by concatenation, so "N" &amp; 2 gives "N2".
    ''' Values drives the unit price, Quantita the quantity column, Sconti each discount figure and
    ''' Totali the line net, the subtotal and the tax rows of the lines table. The footer summary
    ''' does not use any of them.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer

    ''' <summary>
    ''' The decimal places for values, quantities and discounts come from ListaParametri, each
    ''' defaulting to 2. ListaParametri itself must not be Nothing.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal ListaParametri As System.Collections.Generic.Dictionary(Of String, String))

        Login = LoginValue
        ' Utility is created before the kernel helpers and before the parameters are parsed, so it
        ' already exists if a parameter later makes the constructor throw.
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)

        ''Ricava informazioni sui Decimali
        NumeroDecimaliValori = 2
        ' Appending "" turns Nothing into an empty string before Trim. A missing or blank key
        ' keeps the default of 2; a non-integer value throws FormatException out of the
        ' constructor.
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") = True AndAlso ((ListaParametri.Item("NUMERODECIMALIVALORI") & "").Trim <> "") Then
            ' Integer.Parse receives the untrimmed value; its default number style accepts leading
            ' and trailing spaces, so " 3 " yields 3 and every later "N" & 3 format prints three
            ' decimals.
            NumeroDecimaliValori = Integer.Parse(ListaParametri.Item("NUMERODECIMALIVALORI"))
        End If
        NumeroDecimaliQuantita = 2
        ' Quantity places follow the same pattern. With a missing or blank key the default 2
        ' applies, so a quantity of 1234.5 prints as "1,234.50" in the quantity column.
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") = True AndAlso ((ListaParametri.Item("NUMERODECIMALIQUANTITA") & "").Trim <> "") Then
            NumeroDecimaliQuantita = Integer.Parse(ListaParametri.Item("NUMERODECIMALIQUANTITA"))
        End If
        NumeroDecimaliSconti = 2
        ' Discount places follow the same pattern. With the default 2, a discount of 7.5 prints as
        ' "7.50" inside the discount cascade text.
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") = True AndAlso ((ListaParametri.Item("NUMERODECIMALISCONTI") & "").Trim <> "") Then
            NumeroDecimaliSconti = Integer.Parse(ListaParametri.Item("NUMERODECIMALISCONTI"))
        End If
        ' Totals always use two decimals; no parameter overrides this.
        NumeroDecimaliTotali = 2
    End Sub

    ''' <summary>
    ''' Returns the path of the published PDF passed through Utility.CryptData, or "" after logging
    ''' an exception. Because the section methods catch their own errors, a non-empty result does
    ''' not prove the document is complete.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String

        ' The connection is created outside the Try so the Finally block can still test its state
        ' and close it when Open or any later step throws.
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            ' All invoice data is read from the company database named by Login.DBAziendaString;
            ' only the bank description goes through a different connection string.
            DBData.ConnectionString = Login.DBAziendaString
            ' This one open connection is passed down to every section as DBData and reused by
            ' most lookups, the line and note reads, the advance query and the due-date reads.
            DBData.Open()

            ' Labels are always read from the "en" dictionary. Language must be loaded before PDF
            ' runs, since every section reads it. Each label falls back to a literal when its key
            ' is missing.
            Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")

            ' The header returned here drives the rest of the document: its key selects notes,
            ' lines, advances and due dates, and its customers, codes, currency, flags and Totale
            ' fill the page.
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            ' SommaRigheProdotto only carries the grouping decision down to the lines section,
            ' which asks the kernel to regroup the lines before printing them.
            Dim SommaRigheProdotto As Boolean = False
            ' Lines are regrouped only for RaggruppaTutteLeRighe; every other grouping mode prints
            ' lines as stored.
            If TestataFattura.RaggruppaRighe = PWKernel.FunzioniFattureVendita.RaggrupaRighe.RaggruppaTutteLeRighe Then
                SommaRigheProdotto = True
            End If
            ' Slashes in the number become underscores so the result stays a single file name.
            ' Example: number "A/12" gives "FTV_A_12_", followed by DataFattura and ".pdf".
            Dim NomeFile As String = "FTV_" & TestataFattura.NumeroFattura.Replace("/", "_") & "_" & TestataFattura.DataFattura & ".pdf"
            ' NomeFile is appended directly to what CreatePath returns. Printing the same number
            ' and date twice builds the same name, so both prints target the same file in the
            ' temporary folder.
            Dim Percorso As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.trFileTemp, "GENERIC") & NomeFile

            Dim Report As New Siberix.Report.Report()
            ' PDF logs and swallows its own errors, and so does every section below it, so Publish
            ' runs even when part of the layout failed; the published file may then hold only the
            ' parts that were built.
            PDF(DBData, Report, TestataFattura, SommaRigheProdotto)
            ' If Publish throws, the catch returns "" instead of a path, and no encrypted path is
            ' produced.
            Report.Publish(Percorso, Siberix.Report.FileFormat.PDF)

            ' Closing here, before the return value is built, means the Finally check finds the
            ' connection already closed on the normal path and does nothing more.
            DBData.Close()

            Return Utility.CryptData(Percorso)

        Catch ex As Exception
            ' Failures in opening the connection, loading the labels, reading the header, building
            ' the path or publishing all end here. The error is logged with the user from Login
            ' and the caller sees only the empty string, never the exception.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Closes the connection on every path, including exceptions raised after Open.
            If DBData.State <> System.Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' One A4 portrait section. Header and footer are attached before the data container is added.
    ''' </summary>
    Private Sub PDF(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal SommaRigheProdotto As Boolean)

        Try
            ' Every page comes from this single section: the page header, the page footer, the
            ' page numbering and the body container all belong to it, and the body flows over as
            ' many pages as it needs.
            Dim Pagina As Siberix.Report.Section.ISection = Report.AddSection()
            Pagina.PageSize = Siberix.Report.PageSizes.A4
            Pagina.PageOrientation = Siberix.Report.PageOrientation.Portrait

            ' Header and footer are attached to the section itself, so they appear on every page
            ' the body spills onto. Each logs its own failures, so a broken header does not stop
            ' the footer or the body from being built.
            PDF_Header(Pagina)
            PDF_Footer(Pagina)

            ' The body sits in one named container added after the header and footer; PDF_Body
            ' builds its whole table inside it.
            Dim Container As Siberix.Report.IContainer = Pagina.AddContainer("ContainerDati")
            PDF_Body(DBData, Container, TestataFattura, SommaRigheProdotto)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' The header repeats on every page at a height of 50. Its elements are placed at absolute x
    ''' and y positions.
    ''' </summary>
    Private Sub PDF_Header(ByRef Section As Siberix.Report.Section.ISection)
        Try

            ' Two styles serve the whole header: 9-point bold Arial for the company name and
            ' 7-point plain Arial for the address, contact and registration blocks.
            Dim ReportStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ReportStylePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim ReportHeaderContainer As Siberix.Report.Section.IHeader = Section.AddHeader()
            ' Repeat together with the fixed height of 50 reserves the same band at the top of
            ' every page for the logo and the company data.
            ReportHeaderContainer.Repeat = True
            ReportHeaderContainer.Height = 50

            '############### Logo e Intestatario ###############
            Dim LogoPath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.trContentImageLogoAziende, "GENERIC") & "LogoAzienda.png"
            ' A missing logo file leaves the space empty. When present, the logo is drawn at a
            ' fixed 96 by 62.
            If System.IO.File.Exists(LogoPath) = True Then
                Dim ImmaginePagina As New Siberix.Graphics.Image(LogoPath)

                ' The image is anchored at x 20 and y 10, to the left of the text blocks, which
                ' all start at x 245 or further right.
                Dim ImageReport As Siberix.Report.IImage = ReportHeaderContainer.AddImage(ImmaginePagina, 20, 10)
                ImageReport.Width = New Siberix.Report.FixedWidth(96)
                ImageReport.Height = New Siberix.Report.FixedHeight(62)
            End If

            '###################################################
            Dim ReportText As Siberix.Report.Text.IText

            ''''''''''''''''' Denominazione Azienda '''''''''''''''''
            ReportText = ReportHeaderContainer.AddText(245, 12)
            ReportText.Style = ReportStyle
            ReportText.Alignment = Siberix.Report.TextAlignment.Left
            ReportText.AddContent("EXAMPLE TRADING CO")

            ''''''''''''''''' Indirizzo  Azienda 1 '''''''''''''''''
            ReportText = ReportHeaderContainer.AddText(245, 25)
            ReportText.Style = ReportStylePiccolo
            ReportText.Alignment = Siberix.Report.TextAlignment.Left
            Dim Descrizione As String = ""
            ' Each extra line is joined with Environment.NewLine, so the three address lines form
            ' one text element and stay together under the company name.
            Descrizione += "1 SAMPLE ROAD # 01-01"
            Descrizione += System.Environment.NewLine & "EXAMPLE BUSINESS PARK"
            Descrizione += System.Environment.NewLine & "SAMPLE CITY 000000"
            ReportText.AddContent(Descrizione)

            ''''''''''''''''' Indirizzo Azienda 2 '''''''''''''''''
            ReportText = ReportHeaderContainer.AddText(372, 25)
            ReportText.Style = ReportStylePiccolo
            ReportText.Alignment = Siberix.Report.TextAlignment.Left
            Dim DescrizioneAzienda As String = ""
            DescrizioneAzienda += "Tel: (00) 0000-0000"
            DescrizioneAzienda += System.Environment.NewLine & "Fax: (00) 0000-0001"
            DescrizioneAzienda += System.Environment.NewLine & "e-mail:  info@company.example"
            ReportText.AddContent(DescrizioneAzienda)

            '''''''''''''''''''' Numeri Azienda ''''''''''''''''''''
            ReportText = ReportHeaderContainer.AddText(472, 25)
            ReportText.Style = ReportStylePiccolo
            ' A fixed width of 100 from x 472 makes the right-aligned registration numbers end at
            ' 572.
            ReportText.Width = New Siberix.Report.FixedWidth(100)
            ReportText.Alignment = Siberix.Report.TextAlignment.Right
            Dim Indirizzo As String = ""
            ' The two registration lines are joined the same way and right-aligned, so their ends
            ' line up under each other whatever their lengths.
            Indirizzo += "RCB No.: 000000000X"
            Indirizzo += System.Environment.NewLine & "GST Reg. No.: 000000000X"
            ReportText.AddContent(Indirizzo)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the repeating page footer: a light-gray rule across the page and the page numbering.
    ''' The numbering is attached to the section rather than to the footer object, but it is
    ''' configured here together with the footer.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            ' 8-point plain Arial is used only for the page numbering text.
            Dim ReportStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim ReportFooterContainer As Siberix.Report.Section.IFooter = Section.AddFooter()
            ' The footer repeats on every page with a fixed height of 20, enough for the separator
            ' rule and the one line of page numbering.
            ReportFooterContainer.Repeat = True
            ReportFooterContainer.Height = 20


            ' This empty table, with only a light-gray top border, draws the separator line above
            ' the page number.
            Dim tbl As Siberix.Report.Table.ITable = ReportFooterContainer.AddTable(10, 0)
            tbl.Width = New Siberix.Report.FixedWidth(575)
            tbl.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            ' Continua NumeroPaginazione
            Dim _PageNumbering As New Siberix.Report.Section.PageNumbering()
            ' {0} is the current page and {1} the total page count.
            _PageNumbering.Template = "Pagina {0} di {1}"
            ' Example: the second page of a three-page document prints "Pagina 2 di 3" in the
            ' 8-point style. The template is a fixed Italian string, not a dictionary key, so it
            ' does not change with Language.
            _PageNumbering.Style = ReportStyle
            _PageNumbering.OffsetY = 9
            ' Numbering starts afresh for this section and includes the first page.
            _PageNumbering.Continue = False
            _PageNumbering.SkipFirst = False

            ' The numbering object is fully configured before it is assigned to the section, which
            ' then applies it to every page of that section.
            Section.PageNumbering = _PageNumbering
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the body as one outer table holding one nested table. It loads the original holder,
    ''' then calls the header block, the lines and the totals in that order, handing all of them the
    ''' same VAT-base Hashtable and holder record.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal SommaRigheProdotto As Boolean)
        Try

            ' This outer table frames the whole body with spacing of 20 at the top, left and right
            ' and 5 at the bottom; its width follows the container at 100 percent.
            Dim ReportTable As Siberix.Report.Table.ITable = Container.AddTable
            ReportTable.Width = New Siberix.Report.RelativeWidth(100)
            ReportTable.Spacings.Top = 20
            ReportTable.Spacings.Right = 20
            ReportTable.Spacings.Left = 20
            ReportTable.Spacings.Bottom = 5


            ''' Recupero dell'anagrafica 
            ' Intestatario Originale
            Dim AnagraficaCliente As PWKernel.FunzioniElementi.AnagraficaElementi
            ' Keyed by VAT code and holding the taxable base. It is filled by the lines section
            ' and read by the footer through the same Hashtable reference, so PDF_Body_RigheDoc
            ' must run before PDF_Body_Footer.
            Dim ElencoImponibili As System.Collections.Hashtable = New System.Collections.Hashtable

            Dim RReportRow As Siberix.Report.Table.IRow = ReportTable.AddRow()
            ' The outer table has a single row and a single cell. The nested RReportTable inside
            ' that cell is what the three sections fill; its header is used for the document data
            ' block and its body rows for the lines and totals.
            Dim RReportCell As Siberix.Report.Table.ICell = RReportRow.AddCell()
            Dim RReportTable As Siberix.Report.Table.ITable = RReportCell.AddTable()
            RReportTable.Spacings.All = 0

            ' The original holder must exist. An empty code throws, and the catch below leaves the
            ' page with header and footer only.
            AnagraficaCliente = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale,
                                                                           PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.TuttiGliIndirizzi,
                                                                           False, True, False, False, False)
            If (AnagraficaCliente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")


            'Sezione 1: Intestazione
            PDF_Body_Intestazione(DBData, RReportTable, TestataFattura, AnagraficaCliente)

            'Sezione 2: Dettaglio documento e dichiarazione di esenzione iva
            PDF_Body_RigheDoc(DBData, RReportTable, TestataFattura, ElencoImponibili, AnagraficaCliente, SommaRigheProdotto)

            'Sezione 3: Footer
            PDF_Body_Footer(DBData, RReportTable, TestataFattura, ElencoImponibili, AnagraficaCliente)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the repeating document header block. On the left it places the title and a grid with
    ''' number, date, holder code, origin and currency; on the right the billing and shipping boxes;
    ''' below both, the delivery, shipping method, payment and bank boxes.
    ''' </summary>
    Private Sub PDF_Body_Intestazione(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' Five text sizes are used: 12 bold for the title, 10 bold for the number, date and
            ' holder values, 8 bold for names and Attn lines, 8 plain for addresses and looked-up
            ' values, and 5 plain for the small captions.
            Dim ReportStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ReportStylePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ReportStylePiccolo2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ReportStylePiccolo3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim ReportStylePiccolo4 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            Dim ReportText As Siberix.Report.Text.IText


            ' This whole block lives in the table header with Repeat on. Title, numbers, addresses
            ' and terms are therefore redrawn on every page the lines spill onto.
            Dim ReportHeader As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ReportHeader.Repeat = True
            Dim ReportCell As Siberix.Report.Table.ICell

            ' Everything in this method hangs off this one header cell, stacked as two tables:
            ' first the title, reference data and addresses, then the delivery, shipping method,
            ' payment and bank boxes.
            Dim ReportCellIntestazione As Siberix.Report.Table.ICell = ReportHeader.AddCell()
            ' Cliente
            Dim AnagraficaCliente As PWKernel.FunzioniElementi.AnagraficaElementi
            ' The billing name comes from ClienteFatturazione, while the CLIENTE box prints the
            ' IntestatarioOriginale code; the two can differ. A missing billing customer throws,
            ' and the catch skips the rest of this block.
            AnagraficaCliente = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.TuttiGliIndirizzi, False, True, False, False, False)
            If (AnagraficaCliente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            ' Indirizzo Destinazione
            Dim AnagraficaClienteSpedizione As New PWKernel.FunzioniElementi.AnagraficaElementi
            ' RifClieSped holds one code or a comma-separated list, and only a single code is
            ' looked up. Split on "," also yields one element for an empty string, so a blank
            ' value is looked up too. When the lookup finds nothing, the billing customer is used.
            ' With several codes the record stays empty, and the shipping cell later shows the
            ' billing name over blank lines.
            If TestataFattura.RifClieSped.Split(",").Count = 1 Then
                AnagraficaClienteSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.TuttiGliIndirizzi, False, True, False, False, False)
                If (AnagraficaClienteSpedizione.Codice & "").Trim = "" Then AnagraficaClienteSpedizione = AnagraficaCliente
            End If

            ' TIPOCAUSALE of the sales causal decides the title. "N" marks a credit note and takes
            ' precedence over the pre-invoice flag.
            Dim Causale As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True) & ""


            ' ReportTable first holds one row split 40 to 60: the left cell carries the title and
            ' the reference grid, the right cell the billing and shipping boxes.
            Dim ReportTable As Siberix.Report.Table.ITable = ReportCellIntestazione.AddTable()
            ReportTable.Spacings.Top = 10
            Dim QRelazione As Siberix.Report.Table.IRow = ReportTable.AddRow()
            ReportCell = QRelazione.AddCell()
            ReportCell.Width = New Siberix.Report.RelativeWidth(40)
            ReportCell.Alignment.Vertical = CType(6, Siberix.Report.Alignment)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStyle
            ReportText.Paddings.Vertical = 3
            ' The same "N" test also switches the number and date labels below to their
            ' credit-note wording.
            If Causale = "N" Then
                If Language.ContainsKey("htpdoc_notaaccredito") Then
                    ReportText.AddContent(Language.Item("htpdoc_notaaccredito"))
                Else
                    ReportText.AddContent("CREDIT NOTE")
                End If
            Else
                If TestataFattura.PreFattura = True Then
                    If Language.ContainsKey("htpdoc_prefatturavendita") Then
                        ReportText.AddContent(Language.Item("htpdoc_prefatturavendita"))
                    Else
                        ReportText.AddContent("PRE-INVOICE")
                    End If
                Else
                    If Language.ContainsKey("htpdoc_fatturavendita") Then
                        ReportText.AddContent(Language.Item("htpdoc_fatturavendita"))
                    Else
                        ReportText.AddContent("INVOICE")
                    End If
                End If
            End If
            ' The reference grid is nested under the title in the same left cell. Its left border
            ' and each cell's right and top borders draw the boxes. It has four rows: number, date
            ' and holder captions, their values, then origin and currency captions and their
            ' values.
            Dim QDatiRelazione As Siberix.Report.Table.ITable = ReportCell.AddTable()
            QDatiRelazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            Dim QDatiRelazioneNumero As Siberix.Report.Table.IRow = QDatiRelazione.AddRow()
            ReportCell = QDatiRelazioneNumero.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(40)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ' Captions use the 5-point style and the values below them use 10-point bold, so each
            ' box reads as a small caption over a prominent value.
            ReportText.Style = ReportStylePiccolo4
            If Causale = "N" Then
                If Language.ContainsKey("htpdoc_numeronota") Then
                    ReportText.AddContent(Language.Item("htpdoc_numeronota"))
                Else
                    ReportText.AddContent("NUMERO NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_numerofattura") Then
                    ReportText.AddContent(Language.Item("htpdoc_numerofattura"))
                Else
                    ReportText.AddContent("NUMERO FATTURA")
                End If
            End If

            ReportCell = QDatiRelazioneNumero.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(35)
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo4
            If Causale = "N" Then
                If Language.ContainsKey("htpdoc_datanota") Then
                    ReportText.AddContent(Language.Item("htpdoc_datanota"))
                Else
                    ReportText.AddContent("DATA NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_datafattura") Then
                    ReportText.AddContent(Language.Item("htpdoc_datafattura"))
                Else
                    ReportText.AddContent("DATA FATTURA")
                End If
            End If

            ReportCell = QDatiRelazioneNumero.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(25)
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo4
            If Language.ContainsKey("htpdoc_cliente") Then
                ReportText.AddContent(Language.Item("htpdoc_cliente"))
            Else
                ReportText.AddContent("CLIENTE")
            End If


            Dim QDatiRelazioneValori As Siberix.Report.Table.IRow = QDatiRelazione.AddRow()
            ReportCell = QDatiRelazioneValori.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(40)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo
            ' The number prints exactly as stored, slashes included; only the file name built in
            ' GeneraStampa replaces them.
            ReportText.AddContent(TestataFattura.NumeroFattura)

            ReportCell = QDatiRelazioneValori.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(35)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo
            ' DataFattura is a yyyyMMdd string shown as dd/MM/yyyy. A new DateTimeFormatInfo is
            ' culture-independent, so the "/" separators print as slashes whatever the server
            ' culture. An invalid date leaves a single space so the row keeps its height.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                ReportText.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
            Else
                ReportText.AddContent(" ")
            End If

            ReportCell = QDatiRelazioneValori.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(25)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo
            ReportText.AddContent(TestataFattura.IntestatarioOriginale)

            'ulteriori info
            Dim QDatiRelazioneInfo As Siberix.Report.Table.IRow = QDatiRelazione.AddRow()
            ReportCell = QDatiRelazioneInfo.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(50)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo4
            ' The origin and currency captions are fixed English strings, not dictionary keys, so
            ' they stay the same whatever the Language file holds.
            ReportText.AddContent("ORIGIN OF GOODS")

            ReportCell = QDatiRelazioneInfo.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(50)
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo4
            ReportText.AddContent("CURRENCY")


            Dim QDatiRelazioneInfo2 As Siberix.Report.Table.IRow = QDatiRelazione.AddRow()
            ReportCell = QDatiRelazioneInfo2.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(50)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo3
            ' The goods origin is looked up by its ISO3166 column, whereas address countries below
            ' are looked up by their numeric CODICE.
            If (TestataFattura.OrigineMerce & "").Trim <> "" Then
                ReportText.AddContent(Utility.GetCodeValue(DBData, "an_nazioni", TestataFattura.OrigineMerce, "ISO3166", "DESCRIZIONE", False).ToString)
            Else
                ReportText.AddContent(" ")
            End If

            ReportCell = QDatiRelazioneInfo2.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(50)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo3
            ' Valuta is printed as the stored currency code; the same code also prefixes the grand
            ' total in the footer.
            ReportText.AddContent(TestataFattura.Valuta)


            ' The right 60-wide cell gets its own table. Reusing the QDatiRelazione variable for
            ' it leaves the finished left grid untouched, because that grid is already attached to
            ' its own cell.
            ReportCell = QRelazione.AddCell()
            ReportCell.Width = New Siberix.Report.RelativeWidth(60)
            QDatiRelazione = ReportCell.AddTable()


            QDatiRelazioneNumero = QDatiRelazione.AddRow()
            ReportCell = QDatiRelazioneNumero.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ' Only the billing column carries a left border; the shipping column relies on the
            ' billing cell's right border, so the two boxes share one middle rule.
            ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Width = New Siberix.Report.RelativeWidth(50)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo4
            ' These two captions fall back to lower-case Italian text when their keys are missing,
            ' while the title, number, date and holder captions fall back to upper case.
            If Language.ContainsKey("htpdoc_indirizzofatturazione") Then
                ReportText.AddContent(Language.Item("htpdoc_indirizzofatturazione"))
            Else
                ReportText.AddContent("indirizzo fatturazione")
            End If

            ReportCell = QDatiRelazioneNumero.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(50)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo4
            If Language.ContainsKey("htpdoc_indirizzospedizione") Then
                ReportText.AddContent(Language.Item("htpdoc_indirizzospedizione"))
            Else
                ReportText.AddContent("indirizzo spedizione")
            End If

            QDatiRelazioneNumero = QDatiRelazione.AddRow()
            ReportCell = QDatiRelazioneNumero.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(50)
            ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ' Both branches below emit a bold name followed by three text lines. This keeps the
            ' billing and shipping cells the same height so they stay aligned.
            ReportText.Style = ReportStylePiccolo3
            ''indirizzo fatturazione e contatto
            If TestataFattura.IndirizzoClieFatt > 0 Then
                Dim CliFattInd As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)

                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo2
                ReportText.AddContent(AnagraficaCliente.RagioneSociale)

                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo3
                ' Street and house number share the first line; locality, province and postal
                ' code, each separated by one space, form the second. Example: Via "Elm", Civico
                ' "5", Localita "Town", a blank Provincia and CAP "100" print "Elm, 5" and "Town
                ' 100", with two spaces where the province is blank.
                ReportText.AddContent(CliFattInd.Via & ", " & CliFattInd.Civico)
                ReportText.AddContent(System.Environment.NewLine & CliFattInd.Localita & " " & CliFattInd.Provincia & " " & CliFattInd.CAP)
                ' Nazione is a numeric key looked up by CODICE in an_nazioni. Zero or less adds a
                ' line holding only a space, so the cell keeps three address lines either way.
                If CliFattInd.Nazione > 0 Then
                    ReportText.AddContent(System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", CliFattInd.Nazione, "CODICE", "DESCRIZIONE", False) & "").ToString)
                Else
                    ReportText.AddContent(System.Environment.NewLine & " ")
                End If


            Else
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo2
                ReportText.AddContent(AnagraficaCliente.RagioneSociale)

                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo3
                ReportText.AddContent(" ")
                ReportText.AddContent(System.Environment.NewLine & " ")
                ReportText.AddContent(System.Environment.NewLine & " ")

            End If

            ' A contact key that points to no contact throws. The catch at the end of this method
            ' then skips everything after it: the shipping column and the delivery, payment and
            ' bank rows.
            If TestataFattura.ContattoRifFatturazione > 0 Then
                Dim CliFattCont As PWKernel.FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBData, TestataFattura.ContattoRifFatturazione)
                If CliFattCont.Codice <= 0 Then Throw New Exception("er_TestataFattura.ContattoRifFatturazione")
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo2
                ' Example: a contact whose Descrizione is "Accounts" prints "Attn: Accounts" in
                ' bold above the phone lines.
                ReportText.AddContent("Attn: " & CliFattCont.Descrizione)
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo3
                ReportText.AddContent("Tel: " & CliFattCont.Telefono)
                ' Telephone and fax go into one text joined by a line break, so a blank value
                ' still leaves its "Tel: " or "Fax: " caption visible.
                ReportText.AddContent(System.Environment.NewLine & "Fax: " & CliFattCont.Fax)
            Else
                ' With no contact key the captions print without values, keeping the same three
                ' lines as when a contact exists, so the two boxes stay level.
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo2
                ReportText.AddContent("Attn: ")
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo3
                ReportText.AddContent("Tel: ")
                ReportText.AddContent(System.Environment.NewLine & "Fax: ")
            End If

            ' The shipping cell mirrors the billing cell line for line, so the two boxes in this
            ' row keep the same height.
            ReportCell = QDatiRelazioneNumero.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(50)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo3


            ' The shipping address is printed only for a single shipping customer with a positive
            ' address key. Otherwise the billing customer's name is shown over three blank lines.
            If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                Dim CliSpedInd As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieSped)

                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo2
                ' The name comes from the shipping record, which already fell back to the billing
                ' customer when the single shipping code matched no record.
                ReportText.AddContent(AnagraficaClienteSpedizione.RagioneSociale)

                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo3
                ReportText.AddContent(CliSpedInd.Via & ", " & CliSpedInd.Civico)
                ReportText.AddContent(System.Environment.NewLine & CliSpedInd.Localita & " " & CliSpedInd.Provincia & " " & CliSpedInd.CAP)
                If CliSpedInd.Nazione > 0 Then
                    ReportText.AddContent(System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", CliSpedInd.Nazione, "CODICE", "DESCRIZIONE", False) & "").ToString)
                Else
                    ReportText.AddContent(System.Environment.NewLine & " ")
                End If

            Else
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo2
                ReportText.AddContent(AnagraficaCliente.RagioneSociale)

                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo3
                ReportText.AddContent(" ")
                ReportText.AddContent(System.Environment.NewLine & " ")
                ReportText.AddContent(System.Environment.NewLine & " ")
            End If


            ' As on the billing side, a shipping contact key with no matching contact throws and
            ' ends this block.
            If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.ContattoRiFSpedizione > 0 Then
                Dim CliSpedCont As PWKernel.FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBData, TestataFattura.ContattoRiFSpedizione)
                If CliSpedCont.Codice <= 0 Then Throw New Exception("er_TestataFattura.ContattoRiFSpedizione")
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo2
                ReportText.AddContent("Attn: " & CliSpedCont.Descrizione)
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo3
                ReportText.AddContent("Tel: " & CliSpedCont.Telefono)
                ReportText.AddContent(System.Environment.NewLine & "Fax: " & CliSpedCont.Fax)
            Else
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo2
                ReportText.AddContent("Attn: ")
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportStylePiccolo3
                ReportText.AddContent("Tel: ")
                ReportText.AddContent(System.Environment.NewLine & "Fax: ")
            End If


            'Modalità spedizione e pagamento
            ReportTable = ReportCellIntestazione.AddTable()


            ' Each box pair takes two rows, a caption row with top borders and a value row. The
            ' delivery pair closes with bottom borders, and the payment pair below repeats the
            ' same pattern with the same 40 to 60 split.
            QRelazione = ReportTable.AddRow()
            ReportCell = QRelazione.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(40)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo4
            If Language.ContainsKey("htpdoc_modalitaconsegna") Then
                ReportText.AddContent(Language.Item("htpdoc_modalitaconsegna"))
            Else
                ReportText.AddContent("MODALITA CONSEGNA")
            End If
            ReportCell = QRelazione.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(60)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo4
            If Language.ContainsKey("htpdoc_modalitaspedizione") Then
                ReportText.AddContent(Language.Item("htpdoc_modalitaspedizione"))
            Else
                ReportText.AddContent("MODALITA SPEDIZIONE")
            End If

            'info
            QRelazione = ReportTable.AddRow()
            ReportCell = QRelazione.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(40)
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo3
            ' Each code is looked up only when it is not blank; otherwise the cell gets a single
            ' space so its row keeps its height. The shipping method and the payment terms follow
            ' the same rule.
            If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
                ReportText.AddContent((Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True) & "").ToString)
            Else
                ReportText.AddContent(" ")
            End If

            ReportCell = QRelazione.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(60)
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo3
            If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                ReportText.AddContent((Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True) & "").ToString)
            Else
                ReportText.AddContent(" ")
            End If

            QRelazione = ReportTable.AddRow()
            ReportCell = QRelazione.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(40)
            ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo4
            If Language.ContainsKey("htpdoc_modalitapagamento") Then
                ReportText.AddContent(Language.Item("htpdoc_modalitapagamento"))
            Else
                ReportText.AddContent("MODALITA' DI PAGAMENTO")
            End If
            ReportCell = QRelazione.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(60)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo4
            ' The bank caption is a fixed English string, not a dictionary key.
            ReportText.AddContent("BANKING DETAILS")


            QRelazione = ReportTable.AddRow()
            ReportCell = QRelazione.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(40)
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo3
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                ReportText.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "").ToString)
            Else
                ReportText.AddContent(" ")
            End If

            ReportCell = QRelazione.AddCell()
            ReportCell.Paddings.Vertical = 2
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Width = New Siberix.Report.RelativeWidth(60)
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportStylePiccolo3
            If (TestataFattura.BancaAppoggio & "").Trim <> "" Then
                ' The extra conditions are passed to GetCodeValue as a StringCollection; here the
                ' collection holds one condition with the current company code, alongside the key
                ' column CODICEBANCA.
                Dim WhereCaratteristicheCliente As New System.Collections.Specialized.StringCollection()
                WhereCaratteristicheCliente.Add("CODICEAZIENDA='" & Login.Azienda & "'")
                ' Bank descriptions are read through Login.DBString rather than the company
                ' connection DBData, and are filtered to the current company by CODICEAZIENDA.
                ' With no bank set, the cell stays empty.
                ReportText.AddContent((Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "DESCRIZIONE", False, WhereCaratteristicheCliente, "") & "").ToString)
            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the lines table as one row of the main table: the column header, the data rows, the
    ''' page-break divider, and a closing row that draws the bottom rules of every column.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As System.Collections.Hashtable,
                                    ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal SommaRigheProdotto As Boolean)
        Try

            ' Column widths 4, 40, 9, 14, 14, 14 and 5 add up to 100. Every row added to this
            ' table must repeat these cells in this order with a right border, or the vertical
            ' rules break. That applies to header, lines, notes, tax rows, subtotal and the
            ' closing row alike.
            Dim RigheDoc As Siberix.Report.Table.IRow = TablePrincipale.AddRow()
            Dim CellaPrincipale As Siberix.Report.Table.ICell = RigheDoc.AddCell
            ' The lines table is nested in that single row. Its top border separates it from the
            ' header block above, and a vertical spacing of 3 is set around it.
            Dim TableRigaePrincipale As Siberix.Report.Table.ITable = CellaPrincipale.AddTable()
            TableRigaePrincipale.Spacings.Vertical = 3
            TableRigaePrincipale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            '''''''''''''''''''''''''''''''''
            ' RIGHE Documento, Prodotto/Ragione Sociale

            'Sezione 1: Intestazione
            PDF_Body_RigheDoc_Header(TableRigaePrincipale, TestataFattura.Valuta)

            'Sezione 2: Righe e note
            PDF_Body_RigheDoc_Dati(DBData, TableRigaePrincipale, TestataFattura, ListaImponibili, Intestatario, SommaRigheProdotto)

            ' Each helper logs its own errors, so a failure in the column header or in the data
            ' rows still leaves the divider and the closing row in place and the grid closed at
            ' the bottom.
            PDF_Body_Divider(TableRigaePrincipale, TestataFattura)


            ' The closing row holds only empty cells carrying a bottom border, which closes every
            ' column under the last printed row.
            Dim RigheImponibile As Siberix.Report.Table.IRow = TableRigaePrincipale.AddRow()
            Dim CellaDoc As Siberix.Report.Table.ICell = RigheImponibile.AddCell

            ' Only this first cell draws the outer left rule; every other cell draws only its
            ' right edge, which also serves as the left edge of the next column.
            CellaDoc.Width = New Siberix.Report.RelativeWidth(4)
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' A group holding a stretcher with clearance 55 is this row's only content; the other
            ' six cells are empty apart from their borders.
            Dim GruppoCellaDoc As Siberix.Report.IGroup = CellaDoc.AddGroup()
            Dim SpazioCellaDoc As Siberix.Report.IStretcher = GruppoCellaDoc.AddStretcher()
            SpazioCellaDoc.Clearance = 55

            CellaDoc = RigheImponibile.AddCell
            CellaDoc.Width = New Siberix.Report.RelativeWidth(40)
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            CellaDoc = RigheImponibile.AddCell
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Width = New Siberix.Report.RelativeWidth(9)
            CellaDoc = RigheImponibile.AddCell
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Width = New Siberix.Report.RelativeWidth(14)
            CellaDoc = RigheImponibile.AddCell
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Width = New Siberix.Report.RelativeWidth(14)
            CellaDoc = RigheImponibile.AddCell
            CellaDoc.Width = New Siberix.Report.RelativeWidth(14)
            CellaDoc.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc = RigheImponibile.AddCell
            CellaDoc.Width = New Siberix.Report.RelativeWidth(5)
            CellaDoc.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the lines table's repeating header with the seven column captions, each on a light
    ''' gray background and with the same widths as the data rows.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal Valuta As String)
        Try

            ' All header cells share one 8-point bold style and one light gray fill; the captions
            ' are centred horizontally and the cells vertically.
            Dim ReportTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim backgroundBrush As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(218, 218, 218))
            Dim ReportText As Siberix.Report.Text.IText

            ' intestazione tabella
            Dim ReportHeader As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ReportHeader.Repeat = True 'In caso la tabella si estende in più pagine
            Dim ReportCell As Siberix.Report.Table.ICell

            '''''''''''''''''
            ' seconda tabella

            ReportCell = ReportHeader.AddCell()
            ' The header labels sit in a nested table so their cells follow the same relative
            ' widths as the data rows.
            Dim DettaglioSottoTabella As Siberix.Report.Table.ITable = ReportCell.AddTable
            DettaglioSottoTabella.Spacings.All = 0

            Dim SottoTabellaRiga As Siberix.Report.Table.IRow = DettaglioSottoTabella.AddRow()

            ' prima colonna num etichetta
            ReportCell = SottoTabellaRiga.AddCell()
            ReportCell.Background.Brush = backgroundBrush
            ReportCell.Width = New Siberix.Report.RelativeWidth(4)
            ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Paddings.Vertical = 3
            ' The narrow number column has no horizontal padding so its short caption fits in its
            ' 4-wide share.
            ReportCell.Paddings.Horizontal = 0
            ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ReportText.Style = ReportTextStyle
            ' The item, details and unit price captions are fixed English text, while the
            ' quantity, discount, net amount and VAT captions come from the dictionary with
            ' Italian fallbacks.
            ReportText.AddContent("item")

            ' seconda colonna
            ReportCell = SottoTabellaRiga.AddCell()
            ReportCell.Background.Brush = backgroundBrush
            ReportCell.Width = New Siberix.Report.RelativeWidth(40)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Paddings.Vertical = 3
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ReportText.Style = ReportTextStyle
            ReportText.AddContent("details")

            ' terza colonna
            ReportCell = SottoTabellaRiga.AddCell()
            ReportCell.Background.Brush = backgroundBrush
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Width = New Siberix.Report.RelativeWidth(9)
            ReportCell.Paddings.Vertical = 3
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ReportText.Style = ReportTextStyle

            If Language.ContainsKey("htpdoc_quantita") Then
                ReportText.AddContent(Language.Item("htpdoc_quantita"))
            Else
                ReportText.AddContent("quantità")
            End If
            'quarta colonna
            ReportCell = SottoTabellaRiga.AddCell()
            ReportCell.Background.Brush = backgroundBrush
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ReportCell.Width = New Siberix.Report.RelativeWidth(14)
            ReportCell.Paddings.Vertical = 3
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ReportText.Style = ReportTextStyle
            ReportText.AddContent("unit price")


            ' quinta colonna
            ReportCell = SottoTabellaRiga.AddCell()
            ReportCell.Background.Brush = backgroundBrush
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ReportCell.Width = New Siberix.Report.RelativeWidth(14)
            ReportCell.Paddings.Vertical = 3
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ReportText.Style = ReportTextStyle
            If Language.ContainsKey("htpdoc_sconti") Then
                ReportText.AddContent(Language.Item("htpdoc_sconti"))
            Else
                ReportText.AddContent("sconti")
            End If

            ' sesta colonna
            ReportCell = SottoTabellaRiga.AddCell()
            ReportCell.Background.Brush = backgroundBrush
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ReportCell.Width = New Siberix.Report.RelativeWidth(14)
            ReportCell.Paddings.Vertical = 3
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ReportText.Style = ReportTextStyle
            If Language.ContainsKey("htpdoc_importonetto") Then
                ReportText.AddContent(Language.Item("htpdoc_importonetto"))
            Else
                ReportText.AddContent("importo netto")
            End If

            ' settima colonna
            ReportCell = SottoTabellaRiga.AddCell()
            ReportCell.Background.Brush = backgroundBrush
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ReportCell.Width = New Siberix.Report.RelativeWidth(5)
            ReportCell.Paddings.Vertical = 3
            ReportCell.Paddings.Horizontal = 3
            ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = ReportCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ReportText.Style = ReportTextStyle
            If Language.ContainsKey("htpdoc_iva") Then
                ReportText.AddContent(Language.Item("htpdoc_iva"))
            Else
                ReportText.AddContent("iva")
            End If

            ReportHeader.Repeat = True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a delivery-note reference row in the seven-column layout. The delivery note must
    ''' exist, otherwise the exception is logged and no row is added.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RiferimentiDDT_AAAA(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ChiaveDDT As Integer)
        Try
            ' A new DDT helper is created for each call from Login, and the header it returns is
            ' accepted only with a positive Chiave.
            Dim FunzioniDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
            Dim TestataDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita = Nothing
            TestataDDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
            If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")


            Dim ReportText As Siberix.Report.Text.IText
            Dim ReportTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' Setting Bold on the italic font makes the row bold italic, the same look as the
            ' reference rows.
            ReportTextStyle.Font.Bold = True


            Dim RigheDoc As Siberix.Report.Table.IRow = Table.AddRow
            Dim CellaDoc As Siberix.Report.Table.ICell = RigheDoc.AddCell()
            ' Only this first cell has a left border. Its text element stays empty, so a reference
            ' row never shows a line number.
            CellaDoc.Width = New Siberix.Report.RelativeWidth(4)
            CellaDoc.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = CellaDoc.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportTextStyle

            CellaDoc = RigheDoc.AddCell()
            CellaDoc.Width = New Siberix.Report.RelativeWidth(40)
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Paddings.Top = 8
            CellaDoc.Paddings.Bottom = 3
            CellaDoc.Paddings.Horizontal = 3
            CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = CellaDoc.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportTextStyle

            ' Example: number 45 with the fallback caption builds "Nostra DDT:  45 date " followed
            ' by the date as dd/MM/yyyy. Two spaces follow the colon because both ": " and " " are
            ' appended.
            Dim RiferimentiDDT As String = ""
            If Language.ContainsKey("htpdoc_riferimentiddt") Then
                RiferimentiDDT = Language.Item("htpdoc_riferimentiddt")
            Else
                RiferimentiDDT = "Nostra DDT"
            End If
            RiferimentiDDT += ": "
            RiferimentiDDT += " " & TestataDDT.NumeroDDT & " "
            RiferimentiDDT += "date"
            ' DataDDT must be yyyyMMdd. If it is not, ParseExact throws after the row and its
            ' first two cells were added, and the remaining five cells are never added.
            RiferimentiDDT += " " & Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            ReportText.AddContent(RiferimentiDDT)

            ' The five trailing cells carry empty text and right borders only, keeping the column
            ' rules unbroken through the reference row.
            CellaDoc = RigheDoc.AddCell()
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Width = New Siberix.Report.RelativeWidth(9)
            CellaDoc.Paddings.Vertical = 3
            CellaDoc.Paddings.Horizontal = 3
            CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = CellaDoc.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
            ReportText.Style = ReportTextStyle
            ReportText.AddContent("")

            CellaDoc = RigheDoc.AddCell()
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Width = New Siberix.Report.RelativeWidth(14)
            CellaDoc.Paddings.Vertical = 3
            CellaDoc.Paddings.Horizontal = 3
            CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = CellaDoc.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
            ReportText.Style = ReportTextStyle
            ReportText.AddContent("")

            CellaDoc = RigheDoc.AddCell()
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Width = New Siberix.Report.RelativeWidth(14)
            CellaDoc.Paddings.Vertical = 3
            CellaDoc.Paddings.Horizontal = 3
            CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = CellaDoc.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
            ReportText.Style = ReportTextStyle
            ReportText.AddContent("")

            CellaDoc = RigheDoc.AddCell()
            CellaDoc.Width = New Siberix.Report.RelativeWidth(14)
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Paddings.Vertical = 3
            CellaDoc.Paddings.Horizontal = 3
            CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = CellaDoc.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
            ReportText.Style = ReportTextStyle
            ReportText.AddContent("")

            CellaDoc = RigheDoc.AddCell()
            CellaDoc.Width = New Siberix.Report.RelativeWidth(5)
            CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDoc.Paddings.Vertical = 3
            CellaDoc.Paddings.Horizontal = 3
            CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ReportText = CellaDoc.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
            ReportText.Style = ReportTextStyle
            ReportText.AddContent("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a bold italic reference row only when Riferimenti is not blank. The date is appended
    ''' only when DataRiferimenti is a valid date.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            Dim ReportText As Siberix.Report.Text.IText
            Dim ReportTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ReportTextStyle.Font.Bold = True

            ' A row is added only for non-blank text; a line whose reference is blank prints
            ' nothing here, even when the caller saw a change of reference.
            If (RigaFattura.Riferimenti & "").Trim <> "" Then
                Dim RigheDoc As Siberix.Report.Table.IRow = Table.AddRow
                Dim CellaDoc As Siberix.Report.Table.ICell = RigheDoc.AddCell()
                CellaDoc.Width = New Siberix.Report.RelativeWidth(4)
                CellaDoc.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ReportText = CellaDoc.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportTextStyle

                CellaDoc = RigheDoc.AddCell()
                CellaDoc.Width = New Siberix.Report.RelativeWidth(40)
                CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ' A top padding of 8, larger than on the line rows, sets the reference heading
                ' apart from the row above it.
                CellaDoc.Paddings.Top = 8
                CellaDoc.Paddings.Bottom = 3
                CellaDoc.Paddings.Horizontal = 3
                CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ReportText = CellaDoc.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportTextStyle

                Dim Riferimento As String = ""
                If Language.ContainsKey("htpdoc_riferimenti") Then
                    Riferimento = Language.Item("htpdoc_riferimenti")
                Else
                    Riferimento = "Riferimenti"
                End If
                Riferimento += ": "
                If (RigaFattura.Riferimenti & "").Trim <> "" Then
                    ' Example: Riferimenti "PO-7" with a valid date builds "Riferimenti: PO-7
                    ' date " and the date as dd/MM/yyyy; the two spaces come from the appended " "
                    ' and the leading space of " date ". With an invalid date the text ends at
                    ' "PO-7 ".
                    Riferimento += RigaFattura.Riferimenti
                    Riferimento += " "
                    If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                        Riferimento += " date " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    End If
                End If
                ReportText.AddContent(Riferimento)

                ' As in every row of this table, the remaining cells hold empty text but keep
                ' their right borders.
                CellaDoc = RigheDoc.AddCell()
                CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaDoc.Width = New Siberix.Report.RelativeWidth(9)
                CellaDoc.Paddings.Vertical = 3
                CellaDoc.Paddings.Horizontal = 3
                CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ReportText = CellaDoc.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                ReportText.Style = ReportTextStyle
                ReportText.AddContent("")

                CellaDoc = RigheDoc.AddCell()
                CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaDoc.Width = New Siberix.Report.RelativeWidth(14)
                CellaDoc.Paddings.Vertical = 3
                CellaDoc.Paddings.Horizontal = 3
                CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ReportText = CellaDoc.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                ReportText.Style = ReportTextStyle
                ReportText.AddContent("")

                CellaDoc = RigheDoc.AddCell()
                CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaDoc.Width = New Siberix.Report.RelativeWidth(14)
                CellaDoc.Paddings.Vertical = 3
                CellaDoc.Paddings.Horizontal = 3
                CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ReportText = CellaDoc.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                ReportText.Style = ReportTextStyle
                ReportText.AddContent("")

                CellaDoc = RigheDoc.AddCell()
                CellaDoc.Width = New Siberix.Report.RelativeWidth(14)
                CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaDoc.Paddings.Vertical = 3
                CellaDoc.Paddings.Horizontal = 3
                CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ReportText = CellaDoc.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                ReportText.Style = ReportTextStyle
                ReportText.AddContent("")

                CellaDoc = RigheDoc.AddCell()
                CellaDoc.Width = New Siberix.Report.RelativeWidth(5)
                CellaDoc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaDoc.Paddings.Vertical = 3
                CellaDoc.Paddings.Horizontal = 3
                CellaDoc.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ReportText = CellaDoc.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                ReportText.Style = ReportTextStyle
                ReportText.AddContent("")

            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the data rows in page order: top header notes, article lines with their subtotal,
    ''' charge and service lines with their subtotal, one tax row per VAT code with positive tax,
    ''' bottom header notes, and one row per advance already invoiced.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As System.Collections.Hashtable,
                                       ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal SommaRigheProdotto As Boolean)
        Try
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim ReportText As Siberix.Report.Text.IText
            Dim ReportTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim ReportTextStyleGrassetto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ReportRow As Siberix.Report.Table.IRow
            Dim ReportCell As Siberix.Report.Table.ICell

            '''''''''''''''''''''''''''''''''''''''''''''''''''''                             
            ' Note Testata Fattura
            ''''''''''''''''''''''''''''''''''''''''''''''''''''' 
            Dim ElencoNoteTestata As System.Collections.ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.UnaRigaPerOgniCampo, FunzioniCommenti.NoteDaRecuperare.NoteFattura)
            Dim NotaTestata As PWKernel.FunzioniCommenti.Nota
            ' The header notes are read once and scanned twice. POSIZIONE "TESTATA" notes print
            ' here, above the lines; "FONDO" notes print below the tax rows. In both scans, only
            ' notes whose FATTURA field reads "true" (ignoring case and surrounding spaces) are
            ' shown.
            For Each NotaTestata In ElencoNoteTestata
                ' POSIZIONE is trimmed but not lower-cased before the comparison, while FATTURA is
                ' trimmed and lower-cased, so a FATTURA of " True " passes.
                If (NotaTestata.CampiCodice.Item("POSIZIONE") & "").Trim = "TESTATA" AndAlso (NotaTestata.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    ReportRow = Table.AddRow


                    ReportCell = ReportRow.AddCell
                    ReportCell.Width = New Siberix.Report.RelativeWidth(4)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                    ReportText.Style = ReportTextStyle

                    ReportCell = ReportRow.AddCell
                    ReportCell.Width = New Siberix.Report.RelativeWidth(40)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Paddings.Vertical = 3
                    ReportCell.Paddings.Horizontal = 3
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                    ReportText.Style = ReportTextStyle
                    ' Header notes are added as plain content, so any markup in them prints as
                    ' written; the notes under single lines use rich content instead.
                    ReportText.AddContent(NotaTestata.Nota)

                    ' Empty cells with right borders complete the seven columns, so the note row
                    ' keeps the vertical rules of the grid.
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Paddings.Vertical = 3
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(9)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Paddings.Vertical = 3
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Paddings.Vertical = 3
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Paddings.Vertical = 3
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Paddings.Vertical = 3
                    ReportCell.Width = New Siberix.Report.RelativeWidth(5)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                End If
            Next

            ''''''''''''''''''''''''''''''''''''''''''''''            
            ' Righe: prodotto, quantità, prezzo unitario, sconti, importo netto, iva
            ''''''''''''''''''''''''''''''''''''''''''''''

            ''''''''''''''''''
            ''inserimento righe documento
            Dim RigheFattura As System.Collections.ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.UnaRigaPerOgniNota)

            ' When the header asks to group all lines, the kernel regroups them before printing. A
            ' Nothing result throws, and the catch of this method then skips the line rows, tax
            ' rows, closing notes and advance rows.
            If SommaRigheProdotto = True Then
                RigheFattura = FunzioniFattureVendita.RicalcolaRigheConRaggruppamento(RigheFattura, TestataFattura)
                If RigheFattura Is Nothing Then Throw New Exception("er_RicalcolaRigheConRaggruppamento")
            End If

            ''Prima le righe degli articoli
            PDF_Body_RigheDoc_Dati_Righe(DBData, Table, TestataFattura, ElencoImponibili, Intestatario, RigheFattura, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNormale)

            ''Poi le righe delle spese aggiuntive, spese accessorie e trasporto
            PDF_Body_RigheDoc_Dati_Righe(DBData, Table, TestataFattura, ElencoImponibili, Intestatario, RigheFattura, TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseAggiuntive)

            '''''''''''''''''''''
            ' totale per partita iva
            ' inserimento delle varie aliquote raggruppate
            If ElencoImponibili IsNot Nothing Then


                ' Hashtable enumeration order is unspecified, so these VAT rows need not follow
                ' the order in which codes first appeared in the lines. Each Elemento is a
                ' DictionaryEntry: the key is the VAT code and the value is the accumulated base.
                For Each Elemento In ElencoImponibili
                    ' A blank VAT code is left out of the tax rows, even though its base was still
                    ' accumulated.
                    If (Elemento.key.ToString & "").Trim <> "" Then
                        ' CodiceIva holds the DESCRIZIONE column of an_assogiva, which is what the
                        ' Total label shows; the code itself is not printed in this row.
                        Dim CodiceIva As String = Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "DESCRIZIONE", True).ToString
                        Dim Imponibile As Decimal = Elemento.value
                        ' Rate and description come from two separate lookups on the same
                        ' an_assogiva record, keyed by the VAT code.
                        Dim Aliquota As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "ALIQUOTA", True)

                        ' Tax is worked out once per VAT code on the summed base, not per line. It
                        ' is rounded half away from zero to two places. Example: a base of
                        ' 1,234.50 at rate 7 gives 86.415, which becomes 86.42. The footer repeats
                        ' this formula on its own, so both places must change together or the two
                        ' tax figures will differ.
                        Dim imposta As Decimal = Math.Round((Imponibile / 100) * Aliquota, 2, MidpointRounding.AwayFromZero)


                        ' Only codes with a positive tax get a "Total ..." row in the lines table.
                        ' Zero-rate codes appear only in the VAT summary of the footer.
                        If imposta > 0 Then
                            Dim CambioTotaleValuta As Decimal = 0
                            Utility.CambioValuta(DBData, Login.ValutaAzienda, TestataFattura.Valuta, TestataFattura.DataFattura, imposta, CambioTotaleValuta)
                            ReportRow = Table.AddRow
                            ReportCell = ReportRow.AddCell
                            ' The tax row leaves the number column blank, puts its right-aligned
                            ' label in the description column and the amount in the sixth cell,
                            ' the net column.
                            ReportCell.Width = New Siberix.Report.RelativeWidth(4)
                            ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                            ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            ReportText = ReportCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near

                            ReportCell = ReportRow.AddCell
                            ReportCell.Width = New Siberix.Report.RelativeWidth(40)
                            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                            ReportCell.Paddings.Vertical = 10
                            ReportCell.Paddings.Horizontal = 5 'Padding su tutte le parti
                            ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            ReportText = ReportCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                            ReportText.Style = ReportTextStyleGrassetto
                            ' Example: a description "VAT 7%" yields the label "Total VAT 7%: " in
                            ' 9-point bold.
                            ReportText.AddContent("Total " & CodiceIva & ": ")

                            ReportCell = ReportRow.AddCell()
                            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                            ReportCell.Width = New Siberix.Report.RelativeWidth(9)
                            ReportCell = ReportRow.AddCell()
                            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                            ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                            ReportCell = ReportRow.AddCell()
                            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                            ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                            ReportCell = ReportRow.AddCell()
                            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                            ReportCell.Paddings.Vertical = 10
                            ReportCell.Paddings.Horizontal = 3
                            ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                            ReportText = ReportCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                            ReportText.Style = ReportTextStyleGrassetto
                            ' No culture is given here, so the tax amount uses the thread's
                            ' current separators, whereas the line columns force en-US; under
                            ' en-US a tax of 86.42 prints as "86.42".
                            ReportText.AddContent(Decimal.Parse(imposta).ToString("N" & NumeroDecimaliTotali))
                            ReportCell = ReportRow.AddCell()
                            ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                            ReportCell.Width = New Siberix.Report.RelativeWidth(5)
                        End If

                    End If
                Next
            End If

            ''''''''''''''''''''''''''''''''             
            ' Note Testata Fattura
            '''''''''''''''''''''''''''''''''''''
            Dim PrimaNota As Boolean = True
            For Each NotaTestata In ElencoNoteTestata
                ' The same filter as the top scan applies, with FONDO in place of TESTATA; a note
                ' with any other POSIZIONE prints in neither place.
                If (NotaTestata.CampiCodice.Item("POSIZIONE") & "").Trim = "FONDO" AndAlso (NotaTestata.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    ReportRow = Table.AddRow
                    ' KeepSolid keeps each bottom note row in one piece instead of splitting it
                    ' across a page break.
                    ReportRow.KeepSolid = True

                    ReportCell = ReportRow.AddCell
                    ReportCell.Width = New Siberix.Report.RelativeWidth(4)
                    ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Paddings.Horizontal = 3
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near

                    ReportCell = ReportRow.AddCell
                    ReportCell.Width = New Siberix.Report.RelativeWidth(40)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ' Only the first bottom note gets a top padding of 50, which sets the notes
                    ' block apart from the tax rows above it.
                    If PrimaNota = True Then
                        ReportCell.Paddings.Top = 50
                        ReportCell.Paddings.Bottom = 3
                        PrimaNota = False
                    Else
                        ReportCell.Paddings.Vertical = 3
                    End If
                    ReportCell.Paddings.Horizontal = 3
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                    ReportText.Style = ReportTextStyle
                    ReportText.AddContent(NotaTestata.Nota)


                    ReportCell = ReportRow.AddCell()
                    ReportCell.Paddings.Vertical = 3
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(9)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Paddings.Vertical = 3
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Paddings.Vertical = 3
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Paddings.Vertical = 3
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Paddings.Vertical = 3
                    ReportCell.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next


            '''''''''''''''''''''''''''''''''''''
            'Dati Fatture già utilizzate nell'acconto
            '''''''''''''''''''''''''''''''''''''
            Dim SelectDCA As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
            ' Each advance already invoiced against this invoice prints as its own "Already paid"
            ' row. ODBC binds "?" by position, so the parameter name is ignored and only the order
            ' of the Add calls matters.
            Dim ComandoDCA As New System.Data.Odbc.OdbcCommand(SelectDCA, DBData)
            ComandoDCA.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
            Dim AdapterDCA As New System.Data.Odbc.OdbcDataAdapter(ComandoDCA)
            Dim QTableDCA As New System.Data.DataTable()
            ' The connection is already open, so Fill uses it and leaves it open for the footer
            ' queries that follow.
            AdapterDCA.Fill(QTableDCA)
            ' Rows print in the order the query returns them, since the statement sets no
            ' ordering.
            For Each RigaDCA In QTableDCA.Rows
                ReportRow = Table.AddRow
                ReportCell = ReportRow.AddCell
                ReportCell.Width = New Siberix.Report.RelativeWidth(4)
                ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near

                ReportCell = ReportRow.AddCell
                ReportCell.Width = New Siberix.Report.RelativeWidth(40)
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Paddings.Vertical = 3
                ReportCell.Paddings.Horizontal = 3
                ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportTextStyle
                ' DATA must be an eight-digit yyyyMMdd string, otherwise ParseExact throws and the
                ' catch drops this and every later advance row. VALORE uses en-US separators with
                ' the two default decimals of "N". Example: 1500 prints as "1,500.00".
                ReportText.AddContent("Already paid on " & Date.ParseExact(RigaDCA("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(RigaDCA("VALORE")).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                ReportCell = ReportRow.AddCell()
                ReportCell.Paddings.Vertical = 3
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Width = New Siberix.Report.RelativeWidth(9)
                ReportCell = ReportRow.AddCell()
                ReportCell.Paddings.Vertical = 3
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                ReportCell = ReportRow.AddCell()
                ReportCell.Paddings.Vertical = 3
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                ReportCell = ReportRow.AddCell()
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Paddings.Vertical = 3
                ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                ReportCell = ReportRow.AddCell()
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Paddings.Vertical = 3
                ReportCell.Width = New Siberix.Report.RelativeWidth(5)
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints one pass of lines selected by TipoRigaSel, adds each shown line's rounded total to
    ''' ElencoImponibili under its VAT code, and closes the pass with a subtotal row when its total
    ''' is positive.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Righe(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As System.Collections.Hashtable,
                                            ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal RigheFattura As System.Collections.ArrayList, ByVal TipoRigaSel As TelnoVan.TelnoVan.TipoRigaCicloAttivo)
        Try
            ' A product helper is created for each pass; it is used only to look up the product
            ' records of normal lines.
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim ReportText As Siberix.Report.Text.IText
            Dim ReportTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' The 7-point style is used for the unit of measure and the discount cascade; every
            ' other cell of a line uses the 8-point style.
            Dim ReportTextStylePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim ReportRow As Siberix.Report.Table.IRow
            Dim ReportCell As Siberix.Report.Table.ICell

            ' These counters are local, so each pass numbers and subtotals its own lines from
            ' zero.
            Dim ProgressivoRigaArticolo As Integer = 0
            ' TotaleProgressivoArticolo sums VaTot of the shown lines and feeds the subtotal;
            ' ProgressivoRigaArticolo counts the same lines and numbers each row.
            Dim TotaleProgressivoArticolo As Decimal = 0
            'Raggruppa Lotti
            Dim RifDDT As String = ""
            ' Riferimento and DataRiferimento remember the reference of the last shown line, so
            ' the comparison below only ever sees lines that passed both filters.
            Dim Riferimento As String = ""
            Dim DataRiferimento As Integer = 0
            ' Lines are printed in the order the list holds them; a line that fails the type
            ' filter or is a gift leaves every counter and the reference memory untouched.
            For Each RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura In RigheFattura
                '     conversione valuta
                Dim ConversoValore As Decimal = 1
                Utility.CambioValuta(DBData, Login.ValutaAzienda, RigaFattura.Valuta, RigaFattura.DataFattura, RigaFattura.Prezzo, ConversoValore)


                ' selezione delle righe da visualizzare
                Dim VisualizzaRiga As Boolean = False
                ' Two passes run over the same list and pick different line types. The first takes
                ' normal and manually entered lines; the second takes additional charges and
                ' service lines. A RigaCommento line matches neither pass.
                If TipoRigaSel = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNormale Then
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNormale OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.InserimentoManuale Then VisualizzaRiga = True
                ElseIf TipoRigaSel = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseAggiuntive Then
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseAggiuntive OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaServizio Then VisualizzaRiga = True
                End If

                ' Gift lines are dropped entirely: they are not printed, not numbered, and not
                ' added to the subtotal or the VAT base.
                If RigaFattura.Omaggio = True Then VisualizzaRiga = False

                ' Only lines that passed both filters reach this block; numbering, totals, rows,
                ' VAT bases and notes all happen for them alone.
                If VisualizzaRiga = True Then
                    If RifDDT <> RigaFattura.ChiaveDDT.ToString Then
                        RifDDT = RigaFattura.ChiaveDDT.ToString
                        If Integer.Parse(RifDDT) > 0 Then
                            '' Riferimento DDT della Stessa Azienda
                        End If
                    End If
                    ' stampa riferimenti
                    If RigaFattura.Riferimenti <> Riferimento OrElse RigaFattura.DataRiferimenti <> DataRiferimento Then PDF_Body_RigheDoc_Dati_Riferimenti(Table, RigaFattura)
                    ' The reference call above fires only when the reference text or its date
                    ' differs from the previous shown line. Keeping the last values here lets
                    ' consecutive lines with the same reference share one heading row. The
                    ' starting values "" and 0 mean a first line without a reference prints none.
                    Riferimento = RigaFattura.Riferimenti
                    DataRiferimento = RigaFattura.DataRiferimenti

                    ' The subtotal sums the unrounded VaTot, unlike the VAT base. The subtotal and
                    ' the sum of the bases can therefore differ by rounding cents.
                    Dim TotaleRiga As Decimal = RigaFattura.VaTot
                    ' Example: a normal line, a gift line and another normal line are numbered 1
                    ' and 2, since the gift never reaches this counter.
                    ProgressivoRigaArticolo += 1

                    ' Example: two lines with VaTot 10.004 and 20.004 give a subtotal of 30.008,
                    ' which prints as 30.01, while their bases add 10.00 and 20.00, giving 30.00.
                    TotaleProgressivoArticolo = TotaleProgressivoArticolo + (TotaleRiga)

                    ' Each shown line becomes one table row; its cells are added left to right in
                    ' the same order as the column captions.
                    ReportRow = Table.AddRow
                    'prima colonna
                    ReportCell = ReportRow.AddCell
                    ReportCell.Width = New Siberix.Report.RelativeWidth(4)
                    ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Paddings.Top = 5
                    ReportCell.Paddings.Horizontal = 3
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ' The number is centred in the narrow first column, which also draws the outer
                    ' left rule of the table.
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    ReportText.Style = ReportTextStyle
                    ' Only the first pass shows a line number. Charge and service lines leave this
                    ' column blank.
                    If TipoRigaSel = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNormale Then
                        ReportText.AddContent(ProgressivoRigaArticolo)
                    End If

                    ' seconda colonna
                    ReportCell = ReportRow.AddCell
                    ReportCell.Width = New Siberix.Report.RelativeWidth(40)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Paddings.Top = 5
                    ReportCell.Paddings.Horizontal = 3
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                    ReportText.Style = ReportTextStyle
                    ' The description depends on the line type: normal lines use the product
                    ' record, service and manual lines the stored description alone, and charge
                    ' lines the line's own code followed by the stored description.
                    Select Case RigaFattura.TipoRiga
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNormale
                            ' PrelevaProdotto is called for each normal line; an empty Codice in
                            ' the result marks a product that was not found.
                            Dim AnagraficaProdotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, True)
                            ' A line whose product cannot be found is logged and printed with the
                            ' description stored on the line, so the pass, its subtotal and the
                            ' VAT bases still include every line.
                            Dim Descrizione As String = RigaFattura.DescrizioneProdotto
                            If (AnagraficaProdotto.Codice & "").Trim = "" Then
                                Utility.LogRecord(New Exception("er_PrelevaProdotto"), Login.Utente)
                            Else
                                Descrizione = AnagraficaProdotto.Descrizione
                                ' DescrizioniInLingua is scanned in its stored order and the first
                                ' match wins, so that order decides between a generic and a
                                ' document description when both exist.
                                For Each Lingua As PWKernel.FunzioniProdotti.DescrizioneProdotto In AnagraficaProdotto.DescrizioniInLingua
                                    ' The first non-blank English description of generic or document
                                    ' type replaces the base description. If none qualifies, the base
                                    ' description is kept.
                                    If Lingua.Lingua = "EN" AndAlso (Lingua.Valore & "").Trim <> "" AndAlso (Lingua.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DescrizioneGenerico OrElse Lingua.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DescrizioneDocumento) Then
                                        Descrizione = Lingua.Valore
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Example: product "A100" whose English description is "Bolt" prints
                            ' "A100 - Bolt".
                            ReportText.AddContent(RigaFattura.Prodotto & " - " & Descrizione)
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaServizio, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaCommento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.InserimentoManuale
                            ReportText.AddContent(RigaFattura.DescrizioneProdotto)
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseAggiuntive
                            ' Charge lines are not looked up: a line with code "SHIP" and
                            ' description "Freight" prints "SHIP - Freight" straight from the
                            ' line.
                            ReportText.AddContent(RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto)
                    End Select

                    ' The 9-wide quantity column of the header is split here into a 2-wide unit
                    ' cell without a right border and a 7-wide quantity cell. This keeps the
                    ' vertical rule aligned with the header.
                    ReportCell = ReportRow.AddCell
                    ReportCell.Width = New Siberix.Report.RelativeWidth(2)
                    ReportCell.Paddings.Top = 5
                    ReportCell.Paddings.Horizontal = 0
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ' Only normal and manual lines show a unit; charge and service lines leave
                    ' this cell without text.
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNormale OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.InserimentoManuale Then
                        ReportText = ReportCell.AddText()
                        ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Center
                        ReportText.Style = ReportTextStylePiccolo
                        ReportText.AddContent(RigaFattura.UnitaMisura)
                    End If

                    ' prezzo quantità
                    ReportCell = ReportRow.AddCell
                    ' This 7-wide cell carries the right border that closes the quantity column;
                    ' the 2-wide unit cell beside it has none.
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(7)
                    ReportCell.Paddings.Top = 5
                    ReportCell.Paddings.Horizontal = 3
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNormale OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.InserimentoManuale Then
                        ReportText = ReportCell.AddText()
                        ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                        ReportText.Style = ReportTextStyle
                        ' Quantities always use en-US separators with NumeroDecimaliQuantita
                        ' places. Example: 1234.5 with 3 places prints "1,234.500".
                        ReportText.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita, System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                    End If

                    ReportCell = ReportRow.AddCell()
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell.Paddings.Top = 5
                    ReportCell.Paddings.Horizontal = 3
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    ReportText.Style = ReportTextStyle
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaCommento Then
                        ' Example: a price of 12.5 with NumeroDecimaliValori 3 prints "12.500"; a
                        ' price of 1234 with the default 2 prints "1,234.00".
                        ReportText.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori, System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                    End If

                    '''''''''''''''
                    ' Sconti
                    ReportCell = ReportRow.AddCell
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell.Paddings.Top = 5
                    ReportCell.Paddings.Horizontal = 1
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    ReportText.Style = ReportTextStylePiccolo
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaCommento Then
                        Dim ScontoRiga As String = ""
                        ' Non-zero discounts are joined as a cascade with "+" and one trailing
                        ' percent sign. Example: 10 and 5 with two decimals print "10.00+5.00%".
                        ' "+" stands only between printed discounts. With all three at zero the
                        ' cell stays empty.
                        If RigaFattura.Sconto1 <> 0 Then ScontoRiga += RigaFattura.Sconto1.ToString("N" & Me.NumeroDecimaliSconti, System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
                        If RigaFattura.Sconto2 <> 0 Then ScontoRiga += If(ScontoRiga <> "", "+", "") & RigaFattura.Sconto2.ToString("N" & Me.NumeroDecimaliSconti, System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
                        If RigaFattura.Sconto3 <> 0 Then ScontoRiga += If(ScontoRiga <> "", "+", "") & RigaFattura.Sconto3.ToString("N" & Me.NumeroDecimaliSconti, System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
                        If ScontoRiga <> "" Then ReportText.AddContent(ScontoRiga & "%")
                    End If

                    ' importo netto
                    ReportCell = ReportRow.AddCell
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Paddings.Top = 5
                    ReportCell.Paddings.Horizontal = 3
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    ReportText.Style = ReportTextStyle
                    ' The net amount is TotaleRiga, the line's VaTot, with NumeroDecimaliTotali
                    ' places, so 1234.567 prints "1,234.57".
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaCommento Then ReportText.AddContent(TotaleRiga.ToString("N" & NumeroDecimaliTotali, System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                    ' importoiva
                    ReportCell = ReportRow.AddCell
                    ReportCell.Width = New Siberix.Report.RelativeWidth(5)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Paddings.Top = 5
                    ReportCell.Paddings.Horizontal = 3
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    ReportText.Style = ReportTextStyle
                    ' This column shows the raw VAT code, while the tax rows and the footer show
                    ' descriptions looked up from it.
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaCommento Then ReportText.AddContent(RigaFattura.CodiceIva)
                    ' raggruppatore per codice iva 
                    If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) = True Then
                        ' The stored base comes back as Object and is converted to Decimal before
                        ' this line's rounded total is added to it.
                        Dim Imponibile As Decimal = ElencoImponibili.Item(RigaFattura.CodiceIva)
                        ' Math.Round without a mode rounds half to even, while the N format used
                        ' for the net column rounds half away from zero. Example: a VaTot of
                        ' 10.125 shows as 10.13 on the line but adds 10.12 to the base.
                        Imponibile += Math.Round(RigaFattura.VaTot, 2)
                        ElencoImponibili.Item(RigaFattura.CodiceIva) = Imponibile
                    Else
                        ' The first line carrying this code opens its bucket with its own rounded
                        ' total.
                        Dim Imponibile As Decimal = 0
                        Imponibile = Math.Round(RigaFattura.VaTot, 2)
                        ElencoImponibili.Add(RigaFattura.CodiceIva, Imponibile)
                    End If

                    '''''''''''''''''''''''''''''''
                    PDF_Body_RigheDoc_Dati_Note(Table, RigaFattura)
                End If
            Next

            ' The subtotal row appears only when the pass printed at least one line and the summed
            ' total is positive. A pass whose lines total zero or less gets no subtotal row.
            If ProgressivoRigaArticolo > 0 AndAlso TotaleProgressivoArticolo > 0 Then
                Dim CambioTotaleArticoliAziendaSubTotale As Decimal = 0
                Utility.CambioValuta(DBData,
                             Login.ValutaAzienda,
                             TestataFattura.Valuta,
                             TestataFattura.DataFattura,
                             TotaleProgressivoArticolo,
                             CambioTotaleArticoliAziendaSubTotale)
                ' The subtotal row follows all lines of its pass, so articles and charges each
                ' close with their own subtotal.
                PDF_Body_RigheDoc_Dati_SubTotale(Table, TotaleProgressivoArticolo, CambioTotaleArticoliAziendaSubTotale)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints, under an invoice line, each note of that line flagged for the invoice, indented in
    ''' the description column.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Note(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            Dim ReportRow As Siberix.Report.Table.IRow
            Dim ReportCell As Siberix.Report.Table.ICell
            Dim ReportText As Siberix.Report.Text.IText


            Dim ReportTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            ' Note
            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' Prefixing "0" turns a blank TIPONOTA into "0", so the comparison with the enum
                ' value converts a number instead of failing on an empty string. Only notes whose
                ' RIPORTASUFATTURA field reads "true" and whose type is not NotaPartitario are
                ' printed.
                If (Nota.CampiCodice.Item("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & Nota.CampiCodice("TIPONOTA")).Trim <> FunzioniCommenti.TipoNota.NotaPartitario Then
                    ReportRow = Table.AddRow

                    ReportCell = ReportRow.AddCell
                    ReportCell.Width = New Siberix.Report.RelativeWidth(4)
                    ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near

                    ReportCell = ReportRow.AddCell
                    ReportCell.Width = New Siberix.Report.RelativeWidth(40)
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ' A left padding of 8, against 3 on the line rows, indents the note under the
                    ' description.
                    ReportCell.Paddings.Right = 3
                    ReportCell.Paddings.Left = 8
                    ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ReportText = ReportCell.AddText()
                    ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                    ReportText.Style = ReportTextStyle
                    ' The note is added as rich content, so markup inside it is rendered rather
                    ' than printed literally.
                    ReportText.AddRichContent(Nota.Nota)

                    ' The remaining cells are empty with right borders, keeping the vertical rules
                    ' running through the note row.
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(9)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                    ReportCell = ReportRow.AddCell()
                    ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ReportCell.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a bold Sub total row with the amount in the net column, in the same layout as the tax
    ''' rows.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_SubTotale(ByRef Table As Siberix.Report.Table.ITable, ByVal SubTotale As Decimal, ByVal CambioValutaAzienda As Decimal)

        Try
            ' One 8-point bold style serves both the label and the amount.
            Dim ReportTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ReportText As Siberix.Report.Text.IText


            ' A subtotal of zero or less adds no row.
            If SubTotale > 0 Then
                Dim ReportRow As Siberix.Report.Table.IRow = Table.AddRow

                Dim ReportCell As Siberix.Report.Table.ICell = ReportRow.AddCell
                ReportCell.Width = New Siberix.Report.RelativeWidth(4)
                ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near

                ReportCell = ReportRow.AddCell
                ReportCell.Width = New Siberix.Report.RelativeWidth(40)
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ' The label sits right-aligned in the description column with a vertical padding
                ' of 10, the same as the tax rows.
                ReportCell.Paddings.Vertical = 10
                ReportCell.Paddings.Horizontal = 5 'Padding su tutte le parti
                ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                ReportText.Style = ReportTextStyle
                ReportText.AddContent("Sub total: ")

                ReportCell = ReportRow.AddCell()
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Width = New Siberix.Report.RelativeWidth(9)
                ReportCell = ReportRow.AddCell()
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                ReportCell = ReportRow.AddCell()
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                ' The amount goes in the sixth cell, the net column, directly under the line nets
                ' it sums.
                ReportCell = ReportRow.AddCell()
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Paddings.Vertical = 10
                ReportCell.Paddings.Horizontal = 1
                ReportCell.Width = New Siberix.Report.RelativeWidth(14)
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                ReportText.Style = ReportTextStyle
                ' The subtotal uses NumeroDecimaliTotali places with the thread's current culture
                ' separators.
                ReportText.AddContent(Decimal.Parse(SubTotale).ToString("N" & NumeroDecimaliTotali))

                ReportCell = ReportRow.AddCell()
                ReportCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Width = New Siberix.Report.RelativeWidth(5)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the text shown where the lines table breaks across pages.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)

        Try
            Dim ReportTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim ReportText As Siberix.Report.Text.IText

            ' divisore mostrato quando la tabella prosegue nella pagina successiva
            Dim ReportDivider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            ReportDivider.Inner = True

            ' definizione della cella che dovrà contenere la tabella di dettaglio
            Dim ReportCell As Siberix.Report.Table.ICell = ReportDivider.AddCell

            ' aggiungiamo una tabella alla cella dettaglio
            Dim tbl As Siberix.Report.Table.ITable = ReportCell.AddTable
            ' Zero spacing and padding let the continuation text fill the divider cell without
            ' extra gaps.
            tbl.Spacings.All = 0
            tbl.Paddings.All = 0


            Dim row As Siberix.Report.Table.IRow = tbl.AddRow

            Dim cella As Siberix.Report.Table.ICell = row.AddCell

            ' definiamo i bordi 
            cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ReportText = cella.AddText()
            ReportText.Style = ReportTextStyle
            ReportText.Alignment = Siberix.Report.TextAlignment.Center
            ' The continuation text is a fixed Italian string, not a dictionary key.
            ReportText.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            Dim TestataFatturaAcconto As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            TestataFatturaAcconto.Chiave = -1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    Private Sub PDF_Body_Footer(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As System.Collections.Hashtable,
                                   ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try

            Dim ReportTextTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ReportTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)


            ' All footer content comes from the totals method; this wrapper only forwards the
            ' header, the VAT bases and the holder, and logs any error of its own.
            PDF_Body_Footer_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one fixed-height row of three boxes: the VAT summary with the exemption note, the
    ''' due-date grid, and the grand total. TotaleIVA, summed in the first box, is needed by the
    ''' second and third, so their order must not change.
    ''' </summary>
    Private Sub PDF_Body_Footer_TotaleFattura(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As System.Collections.Hashtable,
                                        ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' Four styles are used: 10 bold for the grand total, 8 plain for the exemption note, 4
            ' plain for captions, and 6 plain for VAT values and due dates.
            Dim ReportTextStyleGrande As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ReportTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim ReportTextStylePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            Dim ReportTextStylePiccolo2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            Dim ReportText As Siberix.Report.Text.IText
            Dim ReportRow As Siberix.Report.Table.IRow
            Dim ReportCell As Siberix.Report.Table.ICell


            ' tabella 4 
            ReportRow = Table.AddRow
            ' The totals row has a fixed height of 50. Its three cells (VAT 33, due dates 42,
            ' total 25) add up to the full width, and each aligns its content to the bottom.
            ReportRow.Height = New Siberix.Report.FixedHeight(50)
            ReportCell = ReportRow.AddCell
            ReportCell.Width = New Siberix.Report.RelativeWidth(33)
            ' The VAT and due-date cells draw top, left and bottom borders but no right one; the
            ' next cell's left border and the total cell's full border close each box.
            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Paddings.Vertical = 1
            ReportCell.Paddings.Horizontal = 1
            ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            ' The VAT summary is its own nested table: a caption row, then one row per VAT code,
            ' then the exemption note when there is one.
            Dim IvaBody As Siberix.Report.Table.ITable = ReportCell.AddTable


            ' The captions use 4-point text in cells of 50, 25 and 25 for description, taxable
            ' base and tax; each code row below repeats these widths.
            Dim IvaRow As Siberix.Report.Table.IRow = IvaBody.AddRow
            Dim IvaCell As Siberix.Report.Table.ICell = IvaRow.AddCell
            IvaCell.Paddings.Vertical = 1
            IvaCell.Paddings.Horizontal = 1
            IvaCell.Width = New Siberix.Report.RelativeWidth(50)
            ReportText = IvaCell.AddText()

            ReportText.Style = ReportTextStylePiccolo
            If Language.ContainsKey("htpdoc_iva") Then
                ReportText.AddContent(Language.Item("htpdoc_iva"))
            Else
                ReportText.AddContent("iva")
            End If


            IvaCell = IvaRow.AddCell
            IvaCell.Paddings.Vertical = 1
            IvaCell.Paddings.Horizontal = 1
            IvaCell.Width = New Siberix.Report.RelativeWidth(25)
            ReportText = IvaCell.AddText
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportTextStylePiccolo
            If Language.ContainsKey("htpdoc_imponibile") Then
                ReportText.AddContent(Language.Item("htpdoc_imponibile"))
            Else
                ReportText.AddContent("imponibile")
            End If

            IvaCell = IvaRow.AddCell
            IvaCell.Paddings.Vertical = 1
            IvaCell.Paddings.Horizontal = 1
            IvaCell.Width = New Siberix.Report.RelativeWidth(25)
            ReportText = IvaCell.AddText
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ReportText.Style = ReportTextStylePiccolo
            If Language.ContainsKey("htpdoc_imposta") Then
                ReportText.AddContent(Language.Item("htpdoc_imposta"))
            Else
                ReportText.AddContent("imposta")
            End If

            'stampa ogni assogianzione IVA con l'aliquota
            Dim TotaleIVA As Decimal = 0
            If ElencoImponibili IsNot Nothing Then
                ' The Hashtable is not changed between the tax rows of the lines table and this
                ' loop, so both list the codes in the same order.
                For Each Elemento In ElencoImponibili
                    ' A blank code is skipped here as in the lines table, so its base adds nothing
                    ' to TotaleIVA or to the grand total.
                    If (Elemento.key.ToString & "").Trim <> "" Then
                        ' aliquota
                        IvaRow = IvaBody.AddRow


                        IvaCell = IvaRow.AddCell
                        IvaCell.Paddings.Vertical = 1
                        IvaCell.Paddings.Horizontal = 1
                        IvaCell.Width = New Siberix.Report.RelativeWidth(50)
                        ReportText = IvaCell.AddText()
                        ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        ReportText.Style = ReportTextStylePiccolo2
                        ' When DESCRIZIONEAGGIUNTIVA is filled, it follows the code on a first
                        ' line and the plain description goes on a second line via "<br>" in rich
                        ' content. Otherwise code and description share one plain line.
                        Dim CodiceIva As String = Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True) & ""
                        ' Example: key "V7" with additional text "Standard" and description "VAT
                        ' 7%" prints "V7 - Standard" with "VAT 7%" on the next line; without
                        ' additional text it prints "V7 - VAT 7%".
                        If (CodiceIva & "").Trim <> "" Then
                            ReportText.AddRichContent(Elemento.key.ToString & " - " & CodiceIva & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "DESCRIZIONE", True).ToString)
                        Else
                            ReportText.AddContent(Elemento.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "DESCRIZIONE", True).ToString)
                        End If


                        ' imponibile
                        Dim Imponibile As Decimal = Elemento.value
                        Dim Aliquota As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Elemento.key, "CODICE", "ALIQUOTA", True)
                        ' This is the same formula as the tax rows in the lines table; keep both
                        ' in step.
                        Dim imposta As Decimal = Math.Round((Imponibile / 100) * Aliquota, 2, MidpointRounding.AwayFromZero)
                        ' TotaleIVA sums the tax of every listed code. It feeds both the
                        ' recalculated due dates and the grand total, so this loop must run before
                        ' either of them.
                        TotaleIVA += imposta

                        IvaCell = IvaRow.AddCell
                        IvaCell.Paddings.Vertical = 1
                        IvaCell.Paddings.Horizontal = 1
                        IvaCell.Width = New Siberix.Report.RelativeWidth(25)
                        ReportText = IvaCell.AddText()
                        ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                        ReportText.Style = ReportTextStylePiccolo2
                        ' Bases and tax use "N" with en-US and its default of two decimals,
                        ' regardless of NumeroDecimaliTotali, so a base of 1234.5 prints
                        ' "1,234.50".
                        ReportText.AddContent(Imponibile.ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                        'imposta
                        IvaCell = IvaRow.AddCell
                        IvaCell.Paddings.Vertical = 1
                        IvaCell.Paddings.Horizontal = 1
                        IvaCell.Width = New Siberix.Report.RelativeWidth(25)
                        ReportText = IvaCell.AddText()
                        ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                        ReportText.Style = ReportTextStylePiccolo2
                        ReportText.AddContent(imposta.ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                    End If
                Next
            End If

            ''''''''''''''''''''''
            ' Esenzione
            Dim Esenzione As PWKernel.FunzioniElementi.DichiarazioneEsenzione = Nothing
            ' The exemption declaration is loaded only for a positive EsenzioneIva. The value -1
            ' leads to no lookup.
            If TestataFattura.EsenzioneIva > 0 Then
                ' The declaration is read on the open company connection using the declaration key
                ' stored on the header.
                Esenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            ElseIf TestataFattura.EsenzioneIva = -1 Then
                '' Non serve a nulla lo stato
            End If
            ' The declaration's note prints beneath the VAT table only when the loaded record has
            ' a positive Codice.
            If Esenzione.Codice > 0 Then
                ' The note row spans the full width of the VAT table, below the last code row.
                IvaRow = IvaBody.AddRow
                IvaCell = IvaRow.AddCell
                IvaCell.Paddings.Vertical = 1
                IvaCell.Paddings.Horizontal = 1
                IvaCell.Width = New Siberix.Report.RelativeWidth(100)
                ReportText = IvaCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                ReportText.Style = ReportTextStyle
                ReportText.AddContent(Esenzione.Nota)
            End If

            ' tabella raggruppatore scadenze
            ReportCell = ReportRow.AddCell
            ' The due-date cell takes 42 of the row, between the VAT summary and the total.
            ReportCell.Width = New Siberix.Report.RelativeWidth(42)

            ReportCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ReportCell.Paddings.Vertical = 1
            ReportCell.Paddings.Horizontal = 1
            ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            ' A one-cell caption row comes first; each due-date row added after it holds three
            ' cells.
            Dim Scadenzebody As Siberix.Report.Table.ITable = ReportCell.AddTable
            Dim ScadenzeRow As Siberix.Report.Table.IRow = Scadenzebody.AddRow
            Dim ScadenzeCell As Siberix.Report.Table.ICell = ScadenzeRow.AddCell
            ' raggruppatore scadenze
            ScadenzeCell.Paddings.Vertical = 1
            ScadenzeCell.Paddings.Horizontal = 1
            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(100)
            ReportText = ScadenzeCell.AddText()
            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
            ReportText.Style = ReportTextStylePiccolo
            If Language.ContainsKey("htpdoc_scadenze") Then
                ReportText.AddContent(Language.Item("htpdoc_scadenze"))
            Else
                ReportText.AddContent("scadenze")
            End If

            ' scadenze singole
            Dim FMPagamento As New PWKernel.FunzioniModalitaPagamento(Login)
            Dim ND As Integer = 1 'margine tipo bolla
            ' Due dates are listed only for an invoice with a positive key. Otherwise this cell
            ' holds just its heading, and the total cell further down stays blank.
            If TestataFattura.Chiave > 0 Then

                '' Recupero della gia fatturato con acconto
                Dim ComandoSQLTotaleValoreDCA As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
                Dim ComandoDCA As New System.Data.Odbc.OdbcCommand(ComandoSQLTotaleValoreDCA, DBData)
                ComandoDCA.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
                Dim TotalValoreDCA As Object = ComandoDCA.ExecuteScalar()

                Dim TotaleGiaFatturaDCA As Decimal = 0
                ' SUM over no rows returns DBNull, which leaves the already-invoiced amount at
                ' zero.
                If TotalValoreDCA IsNot DBNull.Value Then
                    ' Example: advances of 150 and 50 give 200, which recalculation then subtracts
                    ' from the header Totale.
                    TotaleGiaFatturaDCA = CDec(TotalValoreDCA)
                End If

                ''inserimento delle scadenze della fattura esistente
                Dim ScadenzeFattura As System.Collections.ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                ' Stored due dates take precedence. The schedule is recalculated only when the
                ' invoice has none stored.
                If ScadenzeFattura IsNot Nothing AndAlso ScadenzeFattura.Count > 0 Then
                    ' prima riga
                    If ScadenzeFattura.Count >= 1 Then
                        ' Up to nine due dates fill a 3 by 3 grid column by column. Row one holds
                        ' items 0, 3 and 6; row two holds 1, 4 and 7; row three holds 2, 5 and 8.
                        ' Example: with five dates, row one shows the first and fourth, row two
                        ' the second and fifth, and row three only the third. A tenth or later
                        ' date is never printed. Empty slots get a single space so every row keeps
                        ' three cells.
                        ScadenzeRow = Scadenzebody.AddRow
                        ScadenzeCell = ScadenzeRow.AddCell
                        ScadenzeCell.Paddings.Vertical = 1
                        ScadenzeCell.Paddings.Horizontal = 1
                        ScadenzeCell.Width = New Siberix.Report.RelativeWidth(34)
                        ReportText = ScadenzeCell.AddText()
                        ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        ReportText.Style = ReportTextStylePiccolo2

                        ' One variable is reused for the items of the first row, index 0, then 3,
                        ' then 6; each item is printed as soon as it is read.
                        Dim ScadenzaPrecedente As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ScadenzeFattura.Item(0)

                        ' A negative stored amount is printed as its absolute value, so
                        ' instalments always show as positive figures.
                        If ScadenzaPrecedente.Importo < 0 Then
                            ' Stored amounts are formatted with "N" and no culture, so their
                            ' separators follow the thread's current culture. The recalculated
                            ' amounts further down force en-US.
                            ReportText.AddContent(Date.ParseExact(ScadenzaPrecedente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaPrecedente.Importo).ToString("N"))
                        Else
                            ' Example: an Importo of -250.5 prints the date, three spaces and
                            ' "250.50" under an en-US thread culture.
                            ReportText.AddContent(Date.ParseExact(ScadenzaPrecedente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaPrecedente.Importo.ToString("N"))
                        End If

                        ''colonna secondaria - 2
                        If ScadenzeFattura.Count >= 4 Then
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(34)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2

                            ' recupera nuova rata
                            ScadenzaPrecedente = ScadenzeFattura(3)

                            If ScadenzaPrecedente.Importo < 0 Then
                                ReportText.AddContent(Date.ParseExact(ScadenzaPrecedente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaPrecedente.Importo).ToString("N"))
                            Else
                                ReportText.AddContent(Date.ParseExact(ScadenzaPrecedente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaPrecedente.Importo.ToString("N"))
                            End If
                        Else
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(34)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2
                            ReportText.AddContent(" ")
                        End If

                        ''colonna terzaria - 3
                        If ScadenzeFattura.Count >= 7 Then
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(34)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2

                            ' recupera nuova rata
                            ScadenzaPrecedente = ScadenzeFattura(6)

                            If ScadenzaPrecedente.Importo < 0 Then
                                ReportText.AddContent(Date.ParseExact(ScadenzaPrecedente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaPrecedente.Importo).ToString("N"))
                            Else
                                ReportText.AddContent(Date.ParseExact(ScadenzaPrecedente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaPrecedente.Importo.ToString("N"))
                            End If
                        Else
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(34)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2
                            ReportText.AddContent(" ")
                        End If
                    End If
                    ' seconda riga
                    If ScadenzeFattura.Count >= 2 Then
                        ScadenzeRow = Scadenzebody.AddRow
                        ScadenzeCell = ScadenzeRow.AddCell
                        ScadenzeCell.Paddings.Vertical = 1
                        ScadenzeCell.Paddings.Horizontal = 1
                        ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                        ReportText = ScadenzeCell.AddText()
                        ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        ReportText.Style = ReportTextStylePiccolo2

                        Dim ScadenzaSeconda As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ScadenzeFattura.Item(1)

                        If ScadenzaSeconda.Importo < 0 Then
                            ReportText.AddContent(Date.ParseExact(ScadenzaSeconda.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaSeconda.Importo).ToString("N"))
                        Else
                            ReportText.AddContent(Date.ParseExact(ScadenzaSeconda.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaSeconda.Importo.ToString("N"))
                        End If
                        ''colonna secondaria - 2
                        If ScadenzeFattura.Count >= 5 Then
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2

                            ' recupera nuova rata
                            ScadenzaSeconda = ScadenzeFattura(4)
                            If ScadenzaSeconda.Importo < 0 Then
                                ReportText.AddContent(Date.ParseExact(ScadenzaSeconda.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaSeconda.Importo).ToString("N"))
                            Else
                                ReportText.AddContent(Date.ParseExact(ScadenzaSeconda.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaSeconda.Importo.ToString("N"))
                            End If
                        Else
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2
                            ReportText.AddContent(" ")
                        End If
                        ''colonna terzaria - 3
                        If ScadenzeFattura.Count >= 8 Then
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2

                            ' recupera nuova rata
                            ScadenzaSeconda = ScadenzeFattura(7)
                            If ScadenzaSeconda.Importo < 0 Then
                                ReportText.AddContent(Date.ParseExact(ScadenzaSeconda.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaSeconda.Importo).ToString("N"))
                            Else
                                ReportText.AddContent(Date.ParseExact(ScadenzaSeconda.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaSeconda.Importo.ToString("N"))
                            End If
                        Else
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2
                            ReportText.AddContent(" ")
                        End If
                    End If
                    ' terza riga
                    If ScadenzeFattura.Count >= 3 Then
                        ScadenzeRow = Scadenzebody.AddRow
                        ScadenzeCell = ScadenzeRow.AddCell
                        ScadenzeCell.Paddings.Vertical = 1
                        ScadenzeCell.Paddings.Horizontal = 1
                        ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                        ReportText = ScadenzeCell.AddText()
                        ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        ReportText.Style = ReportTextStylePiccolo2

                        Dim ScadenzaTerza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ScadenzeFattura.Item(2)
                        If ScadenzaTerza.Importo < 0 Then
                            ReportText.AddContent(Date.ParseExact(ScadenzaTerza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaTerza.Importo).ToString("N"))
                        Else
                            ReportText.AddContent(Date.ParseExact(ScadenzaTerza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaTerza.Importo.ToString("N"))
                        End If
                        ''colonna secondaria - 2
                        If ScadenzeFattura.Count >= 6 Then
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2

                            ' recupera nuova rata
                            ScadenzaTerza = ScadenzeFattura(5)
                            If ScadenzaTerza.Importo < 0 Then
                                ReportText.AddContent(Date.ParseExact(ScadenzaTerza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaTerza.Importo).ToString("N"))
                            Else
                                ReportText.AddContent(Date.ParseExact(ScadenzaTerza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaTerza.Importo.ToString("N"))
                            End If
                        Else
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2
                            ReportText.AddContent(" ")
                        End If
                        ''colonna terzaria - 3
                        If ScadenzeFattura.Count >= 9 Then
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2

                            ' recupera nuova rata
                            ScadenzaTerza = ScadenzeFattura(8)
                            If ScadenzaTerza.Importo < 0 Then
                                ReportText.AddContent(Date.ParseExact(ScadenzaTerza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (-ScadenzaTerza.Importo).ToString("N"))
                            Else
                                ReportText.AddContent(Date.ParseExact(ScadenzaTerza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & ScadenzaTerza.Importo.ToString("N"))
                            End If
                        Else
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2
                            ReportText.AddContent(" ")
                        End If
                    End If
                Else
                    ' ricalcolo delle scadenze
                    Dim ScadenzeCalcolate As System.Collections.ArrayList = FMPagamento.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TotaleGiaFatturaDCA, TotaleIVA, Intestatario.AttributiFinanziari, 0, 0)

                    ' Recalculation spreads the header total minus advances already invoiced,
                    ' together with the summed tax, over the payment terms and the customer's
                    ' financial attributes. Example: a Totale of 1,000.00 with 200.00 already
                    ' invoiced schedules 800.00 plus the tax.
                    If ScadenzeCalcolate IsNot Nothing AndAlso ScadenzeCalcolate.Count > 0 Then
                        ' prima riga
                        If ScadenzeCalcolate.Count >= 1 Then
                            ScadenzeRow = Scadenzebody.AddRow
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(34)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2
                            ' Computed instalments use another type, Scadenza, whose DataScadenza
                            ' must also be a yyyyMMdd string. Example: ValoreRata 400 and
                            ' ValoreIva 28 print "428.00"; unlike the stored branch, a negative
                            ' computed amount keeps its minus sign.
                            Dim ScadenzaPrecedente As PWKernel.FunzioniModalitaPagamento.Scadenza = ScadenzeCalcolate.Item(0)
                            ' Each computed instalment shows its goods share plus its tax share as
                            ' one amount.
                            ReportText.AddContent(Date.ParseExact(ScadenzaPrecedente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaPrecedente.ValoreRata + ScadenzaPrecedente.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                            ''colonna secondaria - 2
                            If ScadenzeCalcolate.Count >= 4 Then
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(34)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ' recupera nuova rata
                                ScadenzaPrecedente = ScadenzeCalcolate(3)
                                ReportText.AddContent(Date.ParseExact(ScadenzaPrecedente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaPrecedente.ValoreRata + ScadenzaPrecedente.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(34)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ReportText.AddContent(" ")
                            End If
                            ''colonna terzaria - 3
                            If ScadenzeCalcolate.Count >= 7 Then
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(34)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ' recupera nuova rata
                                ScadenzaPrecedente = ScadenzeCalcolate(6)
                                ReportText.AddContent(Date.ParseExact(ScadenzaPrecedente.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaPrecedente.ValoreRata + ScadenzaPrecedente.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(34)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ReportText.AddContent(" ")
                            End If
                        End If
                        ' seconda riga
                        If ScadenzeCalcolate.Count >= 2 Then
                            ScadenzeRow = Scadenzebody.AddRow
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2
                            Dim ScadenzaSeconda As PWKernel.FunzioniModalitaPagamento.Scadenza = ScadenzeCalcolate.Item(1)
                            ReportText.AddContent(Date.ParseExact(ScadenzaSeconda.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaSeconda.ValoreRata + ScadenzaSeconda.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            ''colonna secondaria - 2
                            If ScadenzeCalcolate.Count >= 5 Then
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ' recupera nuova rata
                                ScadenzaSeconda = ScadenzeCalcolate(4)
                                ReportText.AddContent(Date.ParseExact(ScadenzaSeconda.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaSeconda.ValoreRata + ScadenzaSeconda.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ReportText.AddContent(" ")
                            End If
                            ''colonna terzaria - 3
                            If ScadenzeCalcolate.Count >= 8 Then
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ' recupera nuova rata
                                ScadenzaSeconda = ScadenzeCalcolate(7)
                                ReportText.AddContent(Date.ParseExact(ScadenzaSeconda.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaSeconda.ValoreRata + ScadenzaSeconda.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ReportText.AddContent(" ")
                            End If
                        End If
                        ' terza riga
                        If ScadenzeCalcolate.Count >= 3 Then
                            ScadenzeRow = Scadenzebody.AddRow
                            ScadenzeCell = ScadenzeRow.AddCell
                            ScadenzeCell.Paddings.Vertical = 1
                            ScadenzeCell.Paddings.Horizontal = 1
                            ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                            ReportText = ScadenzeCell.AddText()
                            ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            ReportText.Style = ReportTextStylePiccolo2
                            Dim ScadenzaTerza As PWKernel.FunzioniModalitaPagamento.Scadenza = ScadenzeCalcolate.Item(2)
                            ReportText.AddContent(Date.ParseExact(ScadenzaTerza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaTerza.ValoreRata + ScadenzaTerza.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            ''colonna secondaria - 2
                            If ScadenzeCalcolate.Count >= 6 Then
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ' recupera nuova rata
                                ScadenzaTerza = ScadenzeCalcolate(5)
                                ReportText.AddContent(Date.ParseExact(ScadenzaTerza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaTerza.ValoreRata + ScadenzaTerza.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ReportText.AddContent(" ")
                            End If
                            ''colonna terzaria - 3
                            If ScadenzeCalcolate.Count >= 9 Then
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ' recupera nuova rata
                                ScadenzaTerza = ScadenzeCalcolate(8)
                                ReportText.AddContent(Date.ParseExact(ScadenzaTerza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & (ScadenzaTerza.ValoreRata + ScadenzaTerza.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ScadenzeCell = ScadenzeRow.AddCell
                                ScadenzeCell.Paddings.Vertical = 1
                                ScadenzeCell.Paddings.Horizontal = 1
                                ScadenzeCell.Width = New Siberix.Report.RelativeWidth(33)
                                ReportText = ScadenzeCell.AddText()
                                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                ReportText.Style = ReportTextStylePiccolo2
                                ReportText.AddContent(" ")
                            End If
                        End If
                    End If
                End If
            End If


            ' tabella 5
            If TestataFattura.Chiave > 0 Then
                ' The total cell has a border on every side, closing the right end of the totals
                ' row.
                ReportCell = ReportRow.AddCell
                ' A width of 25 completes the row: 33 plus 42 plus 25 gives 100.
                ReportCell.Width = New Siberix.Report.RelativeWidth(25)
                ReportCell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Paddings.Vertical = 3
                ReportCell.Paddings.Horizontal = 3
                ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                ReportText.Style = ReportTextStyleGrande
                ' This caption uses the key "totale" without the htpdoc_ prefix that the other
                ' labels use.
                If Language.ContainsKey("totale") Then
                    ReportText.AddContent(Language.Item("totale"))
                Else
                    ReportText.AddContent("totale")
                End If
                ReportText.AddContent(": ")
                ' The grand total adds the tax summed in the footer to the header Totale; advances
                ' are not subtracted here. Example: a Totale of 1,000.00 with tax of 70.00 prints
                ' the currency code followed by "1,070.00", always with two en-US decimals.
                ReportText.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TotaleIVA).ToString("N2", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
            Else
                ' With no positive key the total cell is still added, holding only a space, so the
                ' row keeps its three bordered cells.
                ReportCell = ReportRow.AddCell
                ReportCell.Width = New Siberix.Report.RelativeWidth(25)
                ReportCell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ReportCell.Paddings.Vertical = 3
                ReportCell.Paddings.Horizontal = 3
                ReportCell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                ReportText = ReportCell.AddText()
                ReportText.Alignment.Horizontal = Siberix.Report.Alignment.Far
                ReportText.Style = ReportTextStyleGrande
                ReportText.AddContent(" ")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
