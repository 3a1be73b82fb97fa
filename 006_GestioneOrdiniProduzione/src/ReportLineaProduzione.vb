' Produces a landscape PDF that lists the open production orders of one production line, grouped
' by year and week, with a subtotal row after each week. StampaReportPDF opens the company and
' system ODBC connections, builds the output path and passes both connections to PDF. PDF
' assembles a single section: a header chosen by the print mode, a repeated footer, and a body
' container that PDF_Body fills. PDF_Body nests a wrapper table whose repeated column header comes
' from PDF_Body_Header and whose rows come from PDF_Body_Dati, which calls
' PDF_Body_Dati_TotSettimana at each week change. The header, data and subtotal rows share the
' same relative column widths, which depend on the MostraCommessa flag set in the constructor, so
' the three methods must be changed together.
Imports System.Web
Imports System.Data.Odbc
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports System.Net.Mail
Imports System.Globalization


#Region "Report"


''' <summary>
''' Holds the login, the settings read once in the constructor and the helper objects, and uses them
''' for every report it prints. Nothing is reset between calls, so one instance can print several
''' lines with the same decimal and job-order settings.
''' </summary>
Public Class ReportLineaProduzione
    ''' <summary>
    ''' Login data passed in by the caller. It supplies both connection strings, the user name used
    ''' in some log records and the language code.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from the login. It is used for creating paths, looking up codes, checking dates
    ''' and logging errors.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Texts for the user's language, loaded in the constructor from the dictionary address and the
    ''' "report" group.
    ''' </summary>
    Private Language As Dictionary(Of String, String)

    ''' <summary>
    ''' Caller configuration lists. They are read only in the constructor, for NUMERODECIMALI and
    ''' MOSTRACOMMESSA.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)
    Private ListaFunzioni As Dictionary(Of String, String)

    ''' <summary>
    ''' Helper objects built with the same login. FunzioniRichieste is the one queried in
    ''' PDF_Body_Dati to flag orders that are linked to automatic requests.
    ''' </summary>
    Private FunzioniOrdiniProduzione As FunzioniOrdiniProduzione
    Private FunzioniProdotti As FunzioniProdotti
    Private FunzioniDistintaBase As FunzioniDistintaBase
    Private FunzioniRichieste As FunzioniRichieste

    ''' <summary>
    ''' Digits after the decimal point for the programmed, produced, scrap, versed and residual
    ''' quantities and for the weekly residual total. It becomes the precision of the N format, so a
    ''' value of 2 gives N2.
    ''' </summary>
    Private NumeroDecimali As Integer
    ''' <summary>
    ''' Print mode. SB and DORDAVIO select the kernel headers in PDF; any other value, empty
    ''' included, selects the local PDF_Header.
    ''' </summary>
    Private modStampa As String
    ''' <summary>
    ''' When True, a job-order column is added and the product, versed and residual columns are
    ''' narrowed, so that every table row still totals 100 relative units.
    ''' </summary>
    Private MostraCommessa As Boolean = False


    ''' <summary>
    ''' Stores the inputs, reads the two settings, builds the helpers and loads the language
    ''' dictionary from IndirizzoDictionary. A non-numeric NUMERODECIMALI makes Integer.Parse throw
    ''' out of the constructor, and so does a MOSTRACOMMESSA that Boolean.Parse does not accept as
    ''' True or False. In either case no instance is created.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin,
                   ByVal ListaParametriValue As Dictionary(Of String, String),
                   ByVal ListaFunzioniValue As Dictionary(Of String, String),
                   ByVal IndirizzoDictionary As String,
                   ByVal modStampaVal As String
                   )
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)

        ListaParametri = ListaParametriValue
        ListaFunzioni = ListaFunzioniValue
        modStampa = modStampaVal

        ' The number of decimal digits defaults to 0. The function list is read after the
        ' parameter list, so when both carry NUMERODECIMALI the function value wins: parameters 2
        ' and functions 3 give 3. A blank entry in either list is ignored.
        NumeroDecimali = 0
        If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso Not Trim(ListaParametri("NUMERODECIMALI")) = "" Then NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
        If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso Not Trim(ListaFunzioni("NUMERODECIMALI")) = "" Then NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))

        ' Only the parameter list is consulted for MOSTRACOMMESSA. A missing or blank entry leaves
        ' the flag False.
        If ListaParametri.ContainsKey("MOSTRACOMMESSA") AndAlso Not Trim(ListaParametri("MOSTRACOMMESSA")) = "" Then MostraCommessa = Boolean.Parse(Trim(ListaParametri("MOSTRACOMMESSA")))

        FunzioniProdotti = New FunzioniProdotti(Login)
        FunzioniDistintaBase = New FunzioniDistintaBase(Login)
        FunzioniOrdiniProduzione = New FunzioniOrdiniProduzione(Login)
        FunzioniRichieste = New FunzioniRichieste(Login)

        'Recupero lingua associata all'utente
        Language = Utility.GetDictionary(Login.Lingua.ToLower, IndirizzoDictionary, "report")
    End Sub

    ''' <summary>
    ''' Opens both connections, writes the PDF and returns its path. Nothing is returned if
    ''' opening a connection, building the path or writing the PDF throws. Errors inside PDF are
    ''' logged there and passed on, so no path is returned. An empty FiltraCommessa means no job-order
    ''' filter.
    ''' </summary>
    Public Function StampaReportPDF(ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String, Optional ByVal FiltraCommessa As String = "") As String
        ' Both connections are created outside the Try, so the Finally block can check their state
        ' whatever point the Try reached.
        Dim DBsys As New OdbcConnection
        Dim DBAzienda As New OdbcConnection
        Try
            ' The company database feeds the body and the default header. The system database is
            ' used only by the SB and DORDAVIO kernel headers.
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            ' The file name depends only on the line code, so printing line L1 twice yields the
            ' same path, ending in ReportLineaProduzione_L1.pdf, in the folder that CreatePath
            ' returns. The week, year and job-order filters do not change the name.
            Dim PathOUT As String = Utility.CreatePath(TypePath.Report, "GENERIC", "", "", 0, "") & "ReportLineaProduzione_" & LineaProduzione & ".pdf"
            ' PDF publishes the file before it returns. If it throws, control jumps to the catch
            ' and PathOUT is not returned.
            Call PDF(DBsys, DBAzienda, PathOUT, LineaProduzione, FiltraSettimana, FiltraAnno, FiltraCommessa)

            ' On success the connections are closed here. The Finally block checks their state
            ' again, so it does not close them a second time.
            DBAzienda.Close()
            DBsys.Close()

            Return PathOUT
        Catch ex As Exception
            ' The error is logged with the fixed PWNET tag. The caller sees only Nothing and must
            ' treat that as a failure.
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            ' Runs on both paths. Closing only connections that are not closed also covers a
            ' failure between the two Open calls, when only the company connection is open.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

#Region "PDF"

    ''' <summary>
    ''' Builds one landscape A4 section with the header chosen by print mode, the repeated
    ''' footer and the body container, then publishes it to IndirizzoFile. Any exception is
    ''' logged here and passed on.
    ''' </summary>
    Private Sub PDF(ByRef DBsys As OdbcConnection, ByRef DBData As OdbcConnection, ByVal IndirizzoFile As String, ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String, Optional ByVal FiltraCommessa As String = "")
        Try
            ' One report object with one section. Header, footer and body are all attached to this
            ' section before Publish.
            Dim Report As Siberix.Report.Report = New Siberix.Report.Report
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            ' Landscape A4 sets the width across which the relative column widths of the table are
            ' spread.
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Landscape

            ' Body container; it is assigned only after the header and footer are attached.
            Dim ContainerDatiLibero As Siberix.Report.IContainer

            ' SB and DORDAVIO use the kernel headers, which read the system database. Any
            ' other value, including empty, uses PDF_Header, which reads the company database.
            Select Case modStampa
                Case "SB"
                    ' The kernel report object is created inside each branch and receives the
                    ' system connection and the line code. The three trailing empty strings are
                    ' passed as given.
                    Dim Report_Page As New PWKernel.Report(Login)
                    Call Report_Page.SB_Header_O(DBsys, Section, LineaProduzione, "", "", "")
                Case "DORDAVIO"
                    Dim Report_Page As New PWKernel.Report(Login)
                    Call Report_Page.Dordavio_Header_O(DBsys, Section, LineaProduzione, "", "", "")
                Case Else
                    Call PDF_Header(DBData, Section, LineaProduzione)
            End Select

            ' The footer is added whichever header was chosen. It also receives the job-order
            ' filter so it can mention it.
            Call PDF_Footer(Section, LineaProduzione, FiltraCommessa)


            ' Named container that holds the body. PDF_Body adds the outer table to it.
            ContainerDatiLibero = Section.AddContainer("ContainerDati")
            Call PDF_Body(DBData, ContainerDatiLibero, LineaProduzione, FiltraSettimana, FiltraAnno, FiltraCommessa)

            ' Publish is reached only when PDF_Body did not throw. PDF_Footer and PDF_Header log
            ' their own errors without passing them on, so a missing footer or default header does
            ' not stop the file from being written.
            Report.Publish(IndirizzoFile, Siberix.Report.FileFormat.Pdf)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Rethrowing keeps the original exception, so StampaReportPDF logs it a second time
            ' and returns Nothing.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds a 15-high footer, repeated on each page, with the line, the optional job order and the
    ''' print date and time, then sets page numbering on the section. Errors are logged under the
    ''' user name and are not passed on, so the report can still be published without a footer.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal LineaProduzione As String, Optional ByVal FiltroCommessa As String = "")
        Try
            Dim Text_StyleContratto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            'FOOTER RIPETUTO
            Dim LibraryNamePDFFooter As Siberix.Report.Section.IFooter
            LibraryNamePDFFooter = Section.AddFooter()
            LibraryNamePDFFooter.Repeat = True
            LibraryNamePDFFooter.Height = 15

            ' The footer text is placed at offsets 20 and -2.5 inside the footer band, in 8-point
            ' Arial.
            Dim TestoDisclaimerFooter As Siberix.Report.Text.IText = LibraryNamePDFFooter.AddText(20.0F, -2.5F)
            TestoDisclaimerFooter.Style = Text_StyleContratto
            TestoDisclaimerFooter.Alignment = Siberix.Report.TextAlignment.Left

            ' For line L1 with job order C7 the footer reads "Linea produzione L1 - Commessa C7",
            ' followed by the confidentiality note and the print date and time. With an empty
            ' filter the Commessa part is left out.
            TestoDisclaimerFooter.AddContent("Linea produzione " & LineaProduzione)
            If Not FiltroCommessa = "" Then
                TestoDisclaimerFooter.AddContent(" - Commessa " & FiltroCommessa)
            End If
            ' Date.Now is read twice, so the date and the time come from two separate reads of the
            ' clock.
            TestoDisclaimerFooter.AddContent(" -  Riservato e confidenziale -  Stampa del " & Date.Now.ToString("dd/MM/yyyy") & " Ora: " & Date.Now.ToString("HH:mm"))

            Dim NumeraPagine As New Siberix.Report.Section.PageNumbering
            ' In the template, {0} is replaced by the current page number and {1} by the page
            ' count, using the same 8-point style as the footer text.
            NumeraPagine.Template = "Pagina {0} di {1}"
            NumeraPagine.Style = Text_StyleContratto
            NumeraPagine.OffsetY = 10
            NumeraPagine.Continue = False
            ' With SkipFirst False the first page is numbered as well.
            NumeraPagine.SkipFirst = False
            Section.PageNumbering = NumeraPagine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Default header, used when modStampa is neither SB nor DORDAVIO. It is a repeated 50-high
    ''' band with the line code and the description looked up in an_prz_linee.
    ''' </summary>
    Private Sub PDF_Header(ByRef DBData As OdbcConnection, ByRef Section As Siberix.Report.Section.ISection, ByVal LineaProduzione As String)
        Try
            'Titolo stampa
            'TITOLO DOCUMENTO
            Dim StileTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StileTitolo.Font.Italic = True
            Dim StileSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim StileTiny As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)

            'HEADER RIPETUTO
            Dim LibraryNamePDFHeader As Siberix.Report.Section.IHeader
            ' The header is added to the section and repeated, so every page carries the line
            ' title inside a 50-high band.
            LibraryNamePDFHeader = Section.AddHeader()
            LibraryNamePDFHeader.Repeat = True
            LibraryNamePDFHeader.Height = 50

            ' Title text placed at offsets 120 and 20 inside the header band.
            Dim TestoIniziale2 As Siberix.Report.Text.IText = LibraryNamePDFHeader.AddText(120, 20)
            TestoIniziale2.Style = StileTitolo
            TestoIniziale2.Alignment = Siberix.Report.TextAlignment.Left
            ' The line code is looked up in an_prz_linee by CODICE to fetch DESCRIZIONE, and the
            ' result is appended after "code - ". A lookup that returns nothing leaves only the
            ' code and the dash, for example "L01 - ".
            Dim DescrLineaProd As String = LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            ' Long titles are cut at 25 characters and ".." is added. "L01 - Linea assemblaggio
            ' finale" has 31 characters, so it prints as "L01 - Linea assemblaggio .." with the
            ' space kept before the dots.
            If DescrLineaProd.Length > 25 Then
                TestoIniziale2.AddContent("Linea produzione: " & DescrLineaProd.Substring(0, 25) & "..")
            Else
                TestoIniziale2.AddContent("Linea produzione: " & DescrLineaProd)
            End If


        Catch ex As Exception
            ' The error is logged under the user name and not passed on. The report is still
            ' built, possibly without the title text.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the outer layout: a one-cell row across the full width holding the wrapper table, the
    ''' divider used at page breaks, the repeated column header and the data rows. Exceptions from
    ''' the data rows are logged and passed on to PDF, so nothing is published when they occur.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, ByRef Container As Siberix.Report.IContainer, ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String, Optional ByVal FiltraCommessa As String = "")
        Try
            Dim Text_StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Text_StyleCorpo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' Outer table with a vertical spacing of 18 and a horizontal spacing of 15 around its
            ' cells.
            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable
            TablePrincipale.Spacings.Vertical = 18
            TablePrincipale.Spacings.Horizontal = 15

            'Riga principale one per page
            Dim RowPrincipale As Siberix.Report.Table.IRow = TablePrincipale.AddRow()
            Dim CellPrincipale As Siberix.Report.Table.ICell = RowPrincipale.AddCell
            ' A relative width of 100 gives the single cell the whole row.
            CellPrincipale.Width = New Siberix.Report.RelativeWidth(100.0F)
            Dim TableWrapper As Siberix.Report.Table.ITable = CellPrincipale.AddTable
            ' The bottom border closes the grid under the last row, because the data and subtotal
            ' cells draw only top, left and some right borders.
            TableWrapper.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            'DIVIDER DI RIEMPIMENTO
            Dim DividerRiempi As Siberix.Report.Table.IDivider = TableWrapper.Divider
            DividerRiempi.Height = New Siberix.Report.FixedHeight(15.0F)
            DividerRiempi.Inner = True
            Dim CellaDivider As Siberix.Report.Table.ICell = DividerRiempi.AddCell()
            CellaDivider.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDivider.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim TestoCellaDivider As Siberix.Report.Text.IText = CellaDivider.AddText()
            TestoCellaDivider.Style = Text_StyleCorpo
            TestoCellaDivider.Alignment = Siberix.Report.TextAlignment.Center
            TestoCellaDivider.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            'Testata corpo
            Call PDF_Body_Header(TableWrapper)

            ' The header cells and the data rows are both added to the same wrapper table, so they
            ' share its width and line up column by column.
            Call PDF_Body_Dati(DBData, TableWrapper, LineaProduzione, FiltraSettimana, FiltraAnno, FiltraCommessa)


        Catch ex As Exception
            ' Rethrown so that PDF and StampaReportPDF see the failure and return no path.
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Fills the wrapper's repeated header with one row of column titles on a shaded background,
    ''' nested inside a single header cell. Errors are logged and not passed on, so the report can
    ''' still be published with a partial or empty header.
    ''' </summary>
    Private Sub PDF_Body_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim Text_StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim ColorCella As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(217, 152, 152))
            ' Repeat makes the title row reappear at the top of the table on every page the table
            ' spans.
            TablePrincipale.Header.Repeat = True


            ' The single header cell holds a nested table, so the titles form their own row inside
            ' it.
            Dim CellTESTATA As Siberix.Report.Table.ICell = TablePrincipale.Header.AddCell()
            Dim TableTestata As Siberix.Report.Table.ITable = CellTESTATA.AddTable
            ' Holds the widths that change with MostraCommessa.
            Dim TotCellWith As Integer = 0

            Dim RowHeader As Siberix.Report.Table.IRow = TableTestata.AddRow

            Dim Cella As Siberix.Report.Table.ICell = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            ' Widths are relative. Without the job-order column the header widths are 4, 4, 6, 8,
            ' 23, 10, 7, 7, 5, 7, 7, 10 and 2, which total 100.
            Cella.Width = New Siberix.Report.RelativeWidth(4)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim Testo As Siberix.Report.Text.IText
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("Anno")

            Cella = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            Cella.Width = New Siberix.Report.RelativeWidth(4)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("Set.")

            Cella = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            Cella.Width = New Siberix.Report.RelativeWidth(6)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("N. Ord.")

            Cella = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            Cella.Width = New Siberix.Report.RelativeWidth(8)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("Consegna")

            ' With the job-order column the widths become 4, 4, 6, 8, 8, 19, 10, 7, 7, 5, 5, 5, 10
            ' and 2, again 100. The 8 added here is balanced by 4 taken from Prodotto and 2 each
            ' from Versata and Residua.
            If MostraCommessa Then
                'Aggiunta colonna commessa
                Cella = RowHeader.AddCell()
                Cella.Background.Brush = ColorCella
                Cella.Width = New Siberix.Report.RelativeWidth(8)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.Style = Text_StyleTitolo
                Testo.AddContent("Commessa")
            End If

            Cella = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            ' Product column is 23 wide, or 19 when the job-order column is shown.
            TotCellWith = 23
            If MostraCommessa Then TotCellWith = TotCellWith - 4
            Cella.Width = New Siberix.Report.RelativeWidth(TotCellWith)

            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("Prodotto")

            Cella = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            ' The 10-wide Quantità title covers two data columns: the 3-wide unit of measure and
            ' the 7-wide quantity. A body row therefore has one more cell than this header row.
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("Quantità")

            Cella = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            Cella.Width = New Siberix.Report.RelativeWidth(7)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("Programmata")
            Cella = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            Cella.Width = New Siberix.Report.RelativeWidth(7)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("Prodotta")

            Cella = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            Cella.Width = New Siberix.Report.RelativeWidth(5)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("Scarti")

            Cella = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            ' Versata is 7 wide, or 5 with the job-order column; Residua below follows the same
            ' rule.
            TotCellWith = 7
            If MostraCommessa Then TotCellWith = TotCellWith - 2
            Cella.Width = New Siberix.Report.RelativeWidth(TotCellWith)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("Versata")

            Cella = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            TotCellWith = 7
            If MostraCommessa Then TotCellWith = TotCellWith - 2
            Cella.Width = New Siberix.Report.RelativeWidth(TotCellWith)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("Residua")

            Cella = RowHeader.AddCell()
            Cella.Background.Brush = ColorCella
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' A right border closes the titled part of the header after Nota.
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Text_StyleTitolo
            Testo.AddContent("Nota")

            ' A 2-wide cell with no background or border, placed above the column where
            ' PDF_Body_Dati prints the C mark.
            Cella = RowHeader.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(2)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top


        Catch ex As Exception
            ' The error is logged and not passed on, so the rows are still added under whatever
            ' header was built.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row per open order of the line (STATO empty, STATOORDINE not F), sorted by
    ''' year, week, requested delivery date and order number, with a subtotal row after each
    ''' week. Any error is logged and passed on, so no report is published.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String, Optional ByVal FiltraCommessa As String = "")
        Try
            Dim ColorCellaScuroTot As New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.LightGray)
            Dim ColorCellaSfondoTot As New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.Bisque)
            Dim Text_StyleCorpo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' Settimana and Anno hold the week and year of the previous row. They stay empty until
            ' the first row has been written.
            Dim TotCellWith As Integer = 0
            Dim Settimana As String = ""
            Dim Anno As String = ""

            ' Running weekly sums of the ordered quantity and of the residual quantity. Both are
            ' reset after each subtotal row.
            Dim TotQTProgSet As Decimal = 0
            Dim TotQTProgResSet As Decimal = 0

            Dim Parametri As New List(Of Object)
            ' Only rows with an empty STATO are read.
            Dim Sql As String = "SELECT * FROM dt_ordprz WHERE STATO=''"
            Sql += " AND LINEAPRODUZIONE=?"
            ' The parameters are positional ODBC ? markers, so they must be added in the same
            ' order as their placeholders appear in Sql. Concatenating with "" turns a Nothing
            ' line code into an empty string.
            Parametri.Add(LineaProduzione & "")
            Sql += " AND STATOORDINE<>'F'"
            If Not Trim(FiltraSettimana) = "" And Not Trim(FiltraAnno) = "" Then
                ' Keeps every order up to and including the given week of the given year, plus
                ' all orders of earlier years. For week 12 of year N this means weeks 1 to 12
                ' of N and everything in N-1 and before. The filter applies only when both
                ' week and year are filled. A non-numeric value makes Integer.Parse throw; the
                ' catch below logs it and passes it on.
                Sql += " AND ((SETTIMANA<=? AND ANNO=?) OR ANNO<?)"
                ' The year is added twice because it fills two placeholders, the equality test and
                ' the earlier-years test.
                Parametri.Add(Integer.Parse(Trim(FiltraSettimana)))
                Parametri.Add(Integer.Parse(Trim(FiltraAnno)))
                Parametri.Add(Integer.Parse(Trim(FiltraAnno)))
            End If
            ' A blank filter skips the job-order condition. A non-blank one is bound as given,
            ' without trimming.
            If Not Trim(FiltraCommessa) = "" Then
                Sql += " AND CODICECOMMESSA =?"
                Parametri.Add(FiltraCommessa)
            End If
            ' Ordering by year and then week lets the loop detect a week change by comparing each
            ' row with the previous one.
            Sql += " ORDER BY ANNO,SETTIMANA,DATACONSEGNARICHIESTA,NUMEROORDINE ASC"
            ' The adapter builds its select command from Sql on the company connection, which is
            ' already open.
            Dim Adp As New Odbc.OdbcDataAdapter(Sql, DBData)
            ' Values are bound in list order, which matches the order of the placeholders.
            For Each Valore As Object In Parametri
                Adp.SelectCommand.Parameters.AddWithValue("?", Valore)
            Next
            Dim rs As New DataTable
            Adp.Fill(rs)
            For Each Riga As DataRow In rs.Rows
                ' A subtotal is written only when the week differs from the previous row's. An
                ' empty Settimana means no row has been seen yet, so the first row never
                ' closes a week. Week and year are compared, as the rows come ordered by
                ' ANNO,SETTIMANA.
                If Not Trim(Settimana) = "" AndAlso (Settimana <> Riga("SETTIMANA") OrElse Anno <> (Riga("ANNO") & "")) Then
                    Call PDF_Body_Dati_TotSettimana(DBData, Table, Settimana, TotQTProgSet, TotQTProgResSet)
                    'Azzero tot
                    TotQTProgSet = 0
                    TotQTProgResSet = 0
                End If
                ' AutoOrd flags an order that is tied to at least one automatic request. It
                ' decides whether the C mark appears in the last column.
                Dim AutoOrd As Boolean = False
                'VERIFICO SE CONTIENE ORDINI AUTOMATICI
                Dim ListaLegami As ArrayList = FunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBData, 0, Riga("CHIAVE"), TipoOrdine.RigaOrdine)
                For Each LegameCorrente As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaLegami
                    ' Links with a request key of 0 or less are skipped without a lookup.
                    If LegameCorrente.ChiaveRichiesta > 0 Then
                        Dim Richiesta As FunzioniRichieste.Richiesta = FunzioniRichieste.RecuperaRichiesta(DBData, LegameCorrente.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.PWNet)
                        ' A linked key that returns no request raises er_RecuperaRichiesta.
                        ' The catch of this method logs it and passes it on, so the report
                        ' is not published.
                        If Richiesta.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRichiesta")
                        End If
                        ' One automatic request is enough to set the flag; later links never clear
                        ' it.
                        If Richiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.Automatica Then
                            AutoOrd = True
                        End If
                    End If
                Next

                ' One table row per order. Its cells mirror the header widths, with Um and
                ' Quantità splitting the header's 10-wide Quantità column.
                Dim Row As Siberix.Report.Table.IRow = Table.AddRow()
                Dim Cella As Siberix.Report.Table.ICell
                Dim Testo As Siberix.Report.Text.IText
                '------Anno
                Cella = Row.AddCell()
                Cella.Width = New Siberix.Report.RelativeWidth(4)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.AddContent(Riga("ANNO").ToString)
                '------Settimana
                Cella = Row.AddCell()
                Cella.Width = New Siberix.Report.RelativeWidth(4)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.AddContent(Riga("SETTIMANA").ToString)
                '------Ordine
                Cella = Row.AddCell()
                Cella.Width = New Siberix.Report.RelativeWidth(6)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.AddContent(Riga("NUMEROORDINE").ToString)
                '------Consegna
                Cella = Row.AddCell()
                Cella.Width = New Siberix.Report.RelativeWidth(8)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                ' The delivery date is stored as yyyyMMdd text and shown as dd/MM/yyyy. When
                ' Utility.IsDate rejects it, the cell stays empty.
                If Utility.IsDate(Riga("DATACONSEGNARICHIESTA")) Then
                    Testo.AddContent(Date.ParseExact(Riga("DATACONSEGNARICHIESTA"), "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy"))
                End If
                If MostraCommessa Then
                    '------Commessa
                    Cella = Row.AddCell()
                    Cella.Width = New Siberix.Report.RelativeWidth(8)
                    Cella.Paddings.Vertical = 1.0F
                    Cella.Paddings.Horizontal = 1.0F
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                    Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ' The job-order cell also draws a right border.
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Testo = Cella.AddText()
                    Testo.Style = Text_StyleCorpo
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.AddContent(Riga("CODICECOMMESSA").ToString)
                End If
                '------Prodotto
                Cella = Row.AddCell()
                ' Same product width as the header: 23, or 19 with the job-order column.
                TotCellWith = 23
                If MostraCommessa Then TotCellWith = TotCellWith - 4
                Cella.Width = New Siberix.Report.RelativeWidth(TotCellWith)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' The product code and its description are joined with " - " in one left-aligned
                ' cell.
                Testo.AddContent((Riga("CODICEPRODOTTO") & " - " & Riga("DESCPROD") & "").ToString)
                '------Um
                Cella = Row.AddCell()
                Cella.Width = New Siberix.Report.RelativeWidth(3)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.AddContent((Riga("UM") & "").ToString)
                '------Quantità
                Cella = Row.AddCell()
                Cella.Width = New Siberix.Report.RelativeWidth(7)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                ' The ordered quantity uses plain N, which takes the culture's default number of
                ' decimals rather than NumeroDecimali. It is printed even when it is 0.
                Testo.AddContent(Decimal.Parse(Riga("QUANTITA") & "").ToString("N"))
                'Totale
                TotQTProgSet = TotQTProgSet + Decimal.Parse(Riga("QUANTITA") & "")
                '------Quantità programmata
                Cella = Row.AddCell()
                ' The ordered quantity was added to TotQTProgSet just above, so the weekly
                ' subtotal sums QUANTITA and not the programmed quantity. Rows of 100 and 50 in
                ' the same week give 150.
                Cella.Width = New Siberix.Report.RelativeWidth(7)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                ' Zero programmed, produced, scrap and versed quantities leave their cells blank.
                ' Other values use N with NumeroDecimali digits.
                If Not Decimal.Parse(Riga("QUANTITAPROGRAMMATA")) = 0 Then
                    Testo.AddContent(Decimal.Parse(Riga("QUANTITAPROGRAMMATA")).ToString("N" & NumeroDecimali))
                End If
                '------Quantità prodotta
                Cella = Row.AddCell()
                Cella.Width = New Siberix.Report.RelativeWidth(7)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                If Not Decimal.Parse(Riga("QUANTITAPRODOTTA")) = 0 Then
                    Testo.AddContent(Decimal.Parse(Riga("QUANTITAPRODOTTA")).ToString("N" & NumeroDecimali))
                End If


                '------Quantità scarti
                Cella = Row.AddCell()
                ' The scrap column keeps a width of 5 with or without the job-order column.
                Cella.Width = New Siberix.Report.RelativeWidth(5)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                If Not Decimal.Parse(Riga("QUANTITASCARTI")) = 0 Then
                    Testo.AddContent(Decimal.Parse(Riga("QUANTITASCARTI")).ToString("N" & NumeroDecimali))
                End If

                '------Quantità versata
                Cella = Row.AddCell()
                ' Versata is 7 wide, or 5 with the job-order column, matching its header cell.
                TotCellWith = 7
                If MostraCommessa Then TotCellWith = TotCellWith - 2
                Cella.Width = New Siberix.Report.RelativeWidth(TotCellWith)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                If Not Decimal.Parse(Riga("QUANTITAVERSATA")) = 0 Then
                    Testo.AddContent(Decimal.Parse(Riga("QUANTITAVERSATA")).ToString("N" & NumeroDecimali))
                End If
                '------Quantità Residua
                Cella = Row.AddCell()
                TotCellWith = 7
                If MostraCommessa Then TotCellWith = TotCellWith - 2
                Cella.Width = New Siberix.Report.RelativeWidth(TotCellWith)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right


                ' The residual is the ordered quantity minus the versed quantity: 100 ordered and
                ' 40 versed give 60.
                Dim QTres As Decimal = 0
                ' Rows whose trimmed STATOORDINE is F get no residual. This repeats on the row the
                ' rule that the query applies with STATOORDINE<>'F'.
                If Not CStr(Riga("STATOORDINE") & "").Trim = "F" Then
                    QTres = Decimal.Parse(Riga("QUANTITA") - Riga("QUANTITAVERSATA"))
                End If

                ' Only positive residuals are printed. 100 ordered and 120 versed give -20, which
                ' leaves the cell blank but is still added to the weekly residual total.
                If QTres > 0 Then
                    Testo.AddContent(QTres.ToString("N" & NumeroDecimali))
                End If
                'Totale
                TotQTProgResSet = TotQTProgResSet + QTres
                '------Note
                Cella = Row.AddCell()
                ' The note cell gets its borders and an empty text, which keeps the grid aligned
                ' with the header's Nota column.
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Testo = Cella.AddText()
                Testo.Style = Text_StyleCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                '------Automatismo
                Cella = Row.AddCell()
                ' A 2-wide automation column; C appears only when AutoOrd was set by a linked
                ' automatic request.
                Cella.Width = New Siberix.Report.RelativeWidth(2)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                If AutoOrd = True Then
                    Testo = Cella.AddText()
                    Testo.Style = Text_StyleCorpo
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Testo.AddContent("C")
                End If
                ' Remembered for the week-change test on the next row and for the final subtotal
                ' after the loop.
                Settimana = Riga("SETTIMANA")
                Anno = Riga("ANNO") & ""

            Next
            'Totali ultima settimana
            If Not Trim(Settimana) = "" Then
                ' An empty result set leaves Settimana empty, so no subtotal row is added and the
                ' table holds only its header.
                Call PDF_Body_Dati_TotSettimana(DBData, Table, Settimana, TotQTProgSet, TotQTProgResSet)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Rethrown so that PDF does not publish a report with partial data.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Appends one subtotal row for a week: the label with the week number in the product column,
    ''' the summed ordered quantity in the quantity column and, when positive, the summed residual
    ''' in the residual column. Cell widths repeat those of the data rows, so the totals line up
    ''' under their columns. Errors are logged and not passed on, so a failed subtotal does not stop
    ''' the remaining rows.
    ''' </summary>
    Private Sub PDF_Body_Dati_TotSettimana(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal Settimana As String, ByVal QuantitaInOrdineSet As Decimal, ByVal QuantitaResiduaSet As Decimal)
        Try
            Dim Text_StyleCorpo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Text_StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim TotCellWith As Integer = 0

            Dim Row As Siberix.Report.Table.IRow = Table.AddRow()
            Dim Cella As Siberix.Report.Table.ICell = Row.AddCell()
            Dim Testo As Siberix.Report.Text.IText
            ' The first cells draw only a top border and no left border, so the left part of the
            ' subtotal row reads as one open band.
            Cella.Width = New Siberix.Report.RelativeWidth(4)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleCorpo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.AddContent("")

            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(4)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleCorpo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.AddContent("")
            'Totale settimana
            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(6)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleCorpo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.AddContent("")
            'Totale settimana
            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(8)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleCorpo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center

            ' A blank job-order cell keeps the number of cells equal to that of the data rows when
            ' MostraCommessa is on.
            If MostraCommessa Then
                'Totale settimana
                Cella = Row.AddCell()
                Cella.Width = New Siberix.Report.RelativeWidth(8)
                Cella.Paddings.Vertical = 1.0F
                Cella.Paddings.Horizontal = 1.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            End If

            'Totale settimana
            Cella = Row.AddCell()
            TotCellWith = 23
            If MostraCommessa Then TotCellWith = TotCellWith - 4
            Cella.Width = New Siberix.Report.RelativeWidth(TotCellWith)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleTitolo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' Only the week number is shown. Week 1 of two different years would both read "Totale
            ' settimana 1", although the loop closes each one separately because it also compares
            ' the year.
            Testo.AddContent("Totale settimana " & Settimana)
            'Totale settimana
            Cella = Row.AddCell()
            ' A 3-wide blank cell under the unit-of-measure column.
            Cella.Width = New Siberix.Report.RelativeWidth(3)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleCorpo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            'Totale settimana
            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(7)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleTitolo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            ' The ordered total uses plain N like the quantity on each row, and is printed even
            ' when it is 0.
            Testo.AddContent(QuantitaInOrdineSet.ToString("N"))
            'Totale settimana
            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(7)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleCorpo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            'Totale settimana
            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(7)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleCorpo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            'Totale settimana
            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(5)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleCorpo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            'Totale settimana
            Cella = Row.AddCell()
            TotCellWith = 7
            If MostraCommessa Then TotCellWith = TotCellWith - 2
            Cella.Width = New Siberix.Report.RelativeWidth(TotCellWith)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleCorpo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            'Totale settimana
            Cella = Row.AddCell()
            TotCellWith = 7
            If MostraCommessa Then TotCellWith = TotCellWith - 2
            Cella.Width = New Siberix.Report.RelativeWidth(TotCellWith)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = Cella.AddText()
            Testo.Style = Text_StyleTitolo
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            ' The residual total is shown only when it is positive, with NumeroDecimali digits. A
            ' week whose negative residuals outweigh the positive ones shows an empty cell.
            If QuantitaResiduaSet > 0 Then
                Testo.AddContent(QuantitaResiduaSet.ToString("N" & NumeroDecimali))
            End If

            'Note
            Cella = Row.AddCell()
            ' The note cell closes the bordered part of the row with a right border, as in the
            ' data rows.
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            'Automatismo
            Cella = Row.AddCell()
            ' A trailing 2-wide cell with no border, matching the automation column.
            Cella.Width = New Siberix.Report.RelativeWidth(2)
            Cella.Paddings.Vertical = 1.0F
            Cella.Paddings.Horizontal = 1.0F
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
        Catch ex As Exception
            ' The error is logged and not passed on, so PDF_Body_Dati goes on with the next week.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
#End Region

End Class

#End Region
