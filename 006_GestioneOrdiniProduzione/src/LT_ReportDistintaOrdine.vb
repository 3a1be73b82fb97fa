' Builds a landscape A4 PDF pick list for one production order with the Siberix.Report library and
' returns the path of the file it wrote. StampaReportPDF opens an ODBC connection, loads the order
' and passes both to PDF. PDF adds a repeating page header and footer, then fills one container in
' this order: the order summary grid, the bill-of-materials component table and the packaging
' table. Every builder receives the same open connection and the same order object, and the two
' tables read their rows and shortages through that connection. Most builders log and swallow
' their own errors, so the report still publishes with that part missing. Errors in PDF_Imballo
' and PDF_Imballo_Body propagate instead, which stops publishing and makes StampaReportPDF return
' Nothing.
Imports System.Data.Odbc
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports Siberix.Report.Section
Imports Siberix.Graphics
Imports Siberix.Graphics.Image
Imports PWKernel
Imports TelnoVan
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' The constructor creates the helpers once. Each StampaReportPDF call opens and closes its own
''' connection, so no connection is kept between calls and one instance can print several orders in
''' turn.
''' </summary>
Public Class LT_ReportDistintaOrdine

    ''' <summary>
    ''' The same login builds Utility and all four Funzioni helpers. It also supplies the company
    ''' connection string and the user name written with some logged errors.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' This holds the label dictionary loaded once in the constructor. The header reads it only
    ''' through ContainsKey checks, so a missing entry falls back to a built-in Italian label
    ''' instead of throwing.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' This map and ListaFunzioni are only read for the NUMERODECIMALI key.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)
    Private ListaFunzioni As Dictionary(Of String, String)

    Private FunzioniOrdiniProduzione As FunzioniOrdiniProduzione
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniLogistica As FunzioniLogistica
    Private FunzioniAnagrafiche As FunzioniAnagrafiche

    ''' <summary>
    ''' The default is 0. ListaFunzioni takes precedence over ListaParametri when both hold a
    ''' non-blank value. For example, parameter "2" and function "3" give 3, because the function
    ''' value is read second.
    ''' </summary>
    Private NumeroDecimali As Integer


    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ListaParametriValue As Dictionary(Of String, String), ListaFunzioniValue As Dictionary(Of String, String), IndirizzoDictionary As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        ListaParametri = ListaParametriValue
        ListaFunzioni = ListaFunzioniValue

        NumeroDecimali = 0

        ' A missing, blank or whitespace-only value keeps the current number. Trim also turns a
        ' Nothing value into an empty string, so that case is skipped too. Integer.Parse accepts
        ' surrounding spaces, so " 2 " gives 2. Text that is not an integer throws
        ' FormatException, and nothing here catches it, so the constructor itself fails.
        If ListaParametri.ContainsKey("NUMERODECIMALI") Then
            If (Trim(ListaParametri.Item("NUMERODECIMALI")) <> "") Then
                NumeroDecimali = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
            End If
        End If

        ' This check runs after the parameter check, so a non-blank function value overwrites
        ' whatever the parameter set.
        If ListaFunzioni.ContainsKey("NUMERODECIMALI") Then
            If (Trim(ListaFunzioni.Item("NUMERODECIMALI")) <> "") Then
                NumeroDecimali = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
            End If
        End If

        ' All four helpers share the same login and are reused by every report this instance
        ' prints.
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
        FunzioniLogistica = New PWKernel.FunzioniLogistica(Login)

        ' The language code is always "it". IndirizzoDictionary is passed through unchanged and
        ' used only here.
        Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
    End Sub

    ''' <summary>
    ''' Returns the full path of the generated PDF. It returns Nothing when the connection fails,
    ''' when the order is not found, or when a build error propagates. Errors are logged and never
    ''' thrown to the caller.
    ''' </summary>
    Public Function StampaReportPDF(ChiaveOrdineProd As String) As String
        Dim txtFilePdf As String
        ' The connection is created before the Try so that Finally can see it. If Open fails, the
        ' state stays Closed and Finally skips the Close call.
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Recupero l'Ordine Produzione.
            Dim objHeaderOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            ' The caller's key is passed as a string to the order lookup. The result is checked by
            ' its numeric Chiave, not by Nothing.
            objHeaderOrdine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, ChiaveOrdineProd)
            ' A key of zero or less counts as "order not found". The Catch below logs the
            ' exception text er_OrdineProduzione and returns Nothing, so no file is created.
            If objHeaderOrdine.Chiave <= 0 Then Throw New Exception("er_OrdineProduzione")

            ' The file goes into the TEMP folder and is named after the order number. For example,
            ' order 1234 gives ReportDistintaOrdine_1234.pdf, so printing the same order again
            ' targets the same file name.
            txtFilePdf = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.TEMP) & "ReportDistintaOrdine_" & objHeaderOrdine.NumeroOrdine & ".pdf"
            ' PDF logs and rethrows errors that reach it, so a failed build or publish ends
            ' in the Catch below and no path is returned.
            PDF(DBData, txtFilePdf, objHeaderOrdine)

            ' On success the connection is closed before returning. Finally then finds it Closed
            ' and does nothing more.
            DBData.Close()

            Return txtFilePdf

        Catch ex As Exception
            Utility.LogRecord(ex)
            Return Nothing
        Finally
            ' This covers every failure after a successful Open: order not found, build error or
            ' publish error.
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Errors that reach this level while building or publishing are logged and rethrown to
    ''' the caller.
    ''' </summary>
    Private Sub PDF(ByRef DBData As OdbcConnection, IndirizzoFile As String, OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            ' Each call builds a new Report, so nothing from an earlier order carries over.
            Dim Report As New Siberix.Report.Report()

            ' The report has a single section, so every page shares the A4 landscape layout and
            ' the same header, footer and page numbering.
            Dim Section As Section.ISection = Report.AddSection()
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Landscape

            'Costruisco l'header
            PDF_Header(DBData, Section, OrdineProduzione)
            'Costruisco il footer
            PDF_Footer(Section, OrdineProduzione)

            ' The header and footer are attached to the section before the data container is
            ' added. The three builders then append to the one container in call order, so the
            ' summary, components and packaging appear top to bottom. The component and packaging
            ' tables may run onto later pages.
            Dim Container As IContainer = Section.AddContainer("ContainerDati")

            PDF_Ordine(DBData, Container, OrdineProduzione)
            PDF_Distinta(DBData, Container, OrdineProduzione)
            PDF_Imballo(DBData, Container, OrdineProduzione)

            ' Publish is reached only when no builder threw out of PDF. Header, footer, summary
            ' and component errors are swallowed inside their builders, so such a failure still
            ' publishes a file with that part empty or partial.
            Report.Publish(IndirizzoFile)
        Catch ex As Exception
            Utility.LogRecord(ex)
            Throw
        End Try
    End Sub


    Private Sub PDF_Footer(ByRef Section As Section.ISection, OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            ' One 8-point style is shared by the footer text and the page numbers.
            Dim Style As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim Footer As IFooter = Section.AddFooter()
            ' Repeat makes the footer appear on every page of the section. Height 15 reserves the
            ' band it is drawn in.
            Footer.Repeat = True
            Footer.Height = 15
            Dim TestoFooter As IText = Footer.AddText(20, -2.5)
            TestoFooter.Style = Style
            TestoFooter.Alignment = Siberix.Report.TextAlignment.Left
            ' Date and time come from DateTime.Now when the report is built, not when it is
            ' opened. The HH:mm pattern is 24-hour, so 2:05 in the afternoon prints as 14:05.
            TestoFooter.AddContent("Azienda S.r.l. Ordine produzione n. " & OrdineProduzione.NumeroOrdine & " -  Riservato e confidenziale -  Stampa del " & DateTime.Now.ToString("dd/MM/yyyy") & " Ora: " & DateTime.Now.ToString("HH:mm"))

            ' Page numbering is set on the section rather than on the footer. The library fills
            ' the template's two placeholders, and OffsetY 10 places the numbers within the footer
            ' band.
            Dim PageNumbering As New PageNumbering
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = Style
            PageNumbering.OffsetY = 10
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False

            Section.PageNumbering = PageNumbering
        Catch ex As Exception
            ' Errors are logged with the user name and swallowed, so a failed footer does not stop
            ' the rest of the report.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_Header(ByRef DBData As OdbcConnection, ByRef Section As Section.ISection, OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            ' The title font is created bold, and italic is then switched on through the style's
            ' font. Both settings apply to the title text.
            Dim Style As New Style(New Siberix.Graphics.Font("Arial", 16, FontStyle.Bold), Brushes.Black)
            Style.Font.Italic = True
            Dim StyleAzienda As New Style(New Siberix.Graphics.Font("Arial", 6, FontStyle.Bold), Brushes.Black)
            Dim StyleIndirizzoAzienda As New Style(New Siberix.Graphics.Font("Arial", 4), Brushes.Black)

            ' Repeat puts this header on every page. Height 50 is the band in which the logo and
            ' text positions below are laid out.
            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 50

            ' The logo is optional. When LogoAzienda.png is absent from the web root GENERIC
            ' folder, the image is simply skipped and no error is raised.
            Dim Logo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.WEBROOT, "GENERIC") & "LogoAzienda.png"
            If File.Exists(Logo) Then
                Dim Immagine As Siberix.Graphics.Image = New Siberix.Graphics.Image(Logo)
                ' The logo is placed at x 10 and sized 100 by 35. Its right edge therefore sits at
                ' 110, and the title at x 120 starts 10 points past it.
                Dim PDFImmagine As Siberix.Report.IImage = Header.AddImage(Immagine, 10, 10)
                PDFImmagine.Width = New Siberix.Report.FixedWidth(100)
                PDFImmagine.Height = New FixedHeight(35)
            End If
            ' Reusing the Text variable for each new text element is safe, because each AddText
            ' call returns a separate element that is already attached to the header.
            Dim Text As IText = Header.AddText(120, 20)
            Text.Style = Style
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("Ordine produzione: " & "Distinta di prelievo ")

            ' INFORMAZIONI SULL'AZIENDA
            Text = Header.AddText(630, 12)
            ' This block and the address lines at x 630 form the right-hand company column. The
            ' registration details are placed further right at x 750, y 28.
            Text.Style = StyleAzienda
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("Azienda  S.r.l. ad unico socio")


            '----------------------------------------------------------------------------------
            'INDIRIZZO AZIENDA

            Text = Header.AddText(630, 22)
            Text.Style = StyleIndirizzoAzienda
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' The address block is built as one string with Environment.NewLine between lines and
            ' added as a single text element at y 22.
            Dim TestoServizio As String
            TestoServizio = ""
            'Sede Legale e sede operativa con controllo sulla presenza nel dictionary
            If Language.ContainsKey("htpdoc_sedelegale") = True Then
                TestoServizio &= Language.Item("htpdoc_sedelegale")
            Else
                TestoServizio &= "Sede Legale"
            End If
            TestoServizio &= ": Via Esempio, 1  00000  Città (XX)"
            TestoServizio &= Environment.NewLine
            If Language.ContainsKey("htpdoc_sedeoperativa") = True Then
                TestoServizio &= Language.Item("htpdoc_sedeoperativa")
            Else
                TestoServizio &= "Sede Operativa"
            End If
            TestoServizio &= ": Via Esempio, 2  00000  Città (XX) "
            TestoServizio &= Environment.NewLine & "Tel. +39/00/0000000"
            TestoServizio &= Environment.NewLine

            ' This uses the same lookup-or-default rule, with its own key, for the administration
            ' label.
            If Language.ContainsKey("lt_ufamministrazione") = True Then
                TestoServizio &= Language.Item("lt_ufamministrazione")
            Else
                TestoServizio &= "Uff. Amministrazione"
            End If
            TestoServizio &= ": amministrazione@azienda.example"
            TestoServizio &= Environment.NewLine

            Text.AddContent(TestoServizio)


            'INFORMAZIONI SULL'AZIENDA
            Text = Header.AddText(750, 28)
            Text.Style = StyleIndirizzoAzienda
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Dim TestoRea As String
            ' These registration lines are fixed text and do not go through the Language
            ' dictionary.
            TestoRea = "Cap. soc. i.v. euro 10.000,00"
            TestoRea &= Environment.NewLine & "R.E.A. nr. XX-000000"
            TestoRea &= Environment.NewLine & "C.F. / P.IVA 00000000000"
            Text.AddContent(TestoRea)


        Catch ex As Exception
            ' Errors are logged with the user name and swallowed. A failure part-way leaves
            ' whatever elements were already added, for example the logo without the address
            ' block.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a two-row boxed grid of label/value pairs. Each label cell draws its left and top
    ''' borders, each value cell draws its top border, and the table's bottom border closes the
    ''' grid. In the first row the widths sum to 100: six cells of 7, then 28 for the product and 30
    ''' for the production line.
    ''' </summary>
    Private Sub PDF_Ordine(ByRef DBData As OdbcConnection, ByRef Container As IContainer, OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            Dim style As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

            ' A relative width of 100 makes the summary span the full container. The top spacing
            ' of 10 separates it from the header band.
            Dim Table As ITable = Container.AddTable()
            Table.Width = New RelativeWidth(100)
            Table.Spacings.Horizontal = 15
            Table.Spacings.Top = 10
            Table.Borders.Bottom = New Border(Pens.LightGray)

            Dim Row As IRow = Table.AddRow()
            Dim Cell As ICell = Row.AddCell()
            ' A left border on the label cell and a top border on the value cell box each pair as
            ' one unit. Only the closing value cell of a group also draws a right border.
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Dim Text As IText = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent("Ordine n.")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent(OrdineProduzione.NumeroOrdine)

            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent("Data: ")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent(OrdineProduzione.DataOrdine)

            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent("Prodotto: ")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(28)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Dim Prodotto As String
            ' Code and description are joined with " - ". For example, code ABC and description
            ' Bracket give "ABC - Bracket".
            Prodotto = OrdineProduzione.CodiceProdotto & " - " & OrdineProduzione.DescProd

            Text.AddContent(Prodotto)

            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent("Linea prod: ")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(30)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Dim LineaProd As String
            ' The line code is followed by the value Utility.GetCodeValue returns for it. The
            ' table name an_prz_linee and the columns CODICE and DESCRIZIONE are passed as its
            ' arguments. This needs the open connection passed in from StampaReportPDF.
            LineaProd = OrdineProduzione.LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", OrdineProduzione.LineaProduzione, "CODICE", "DESCRIZIONE") & ""

            Text.AddContent(LineaProd)

            '-------------------------------------------------------------------
            'SECONDA RIGA
            Row = Table.AddRow()
            ' The second row must also total 100. Twelve cells of 7 plus the blank cell of 16 give
            ' 84 + 16 = 100.
            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent("Magazzino")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            ' The warehouse is printed as the code stored on the order; no description lookup is
            ' done here.
            Text.AddContent(OrdineProduzione.Magazzino)

            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent("Data inizio")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent(OrdineProduzione.DataInizioProdPrevista)

            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent("Data fine: ")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent(OrdineProduzione.DataFineProdPrevista)

            ' This cell has borders but no content. It is the 16-wide gap that separates the dates
            ' from the quantity group and keeps the row total at 100.
            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(16)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style

            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent("Quantita")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent(OrdineProduzione.Quantita)

            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent("Qtà Versata")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            ' The delivered quantity is printed unformatted, without the N2 pattern the tables
            ' use.
            Text.AddContent(OrdineProduzione.QuantitaVersata)

            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            Text.AddContent("Qtà Residua: ")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(7)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = style
            ' The residual is computed here and not read from the order. For example, 100 ordered
            ' and 40 delivered prints 60. Unlike the component table, it is printed even when zero
            ' or negative, so 100 and 120 print -20.
            Text.AddContent(OrdineProduzione.Quantita - OrdineProduzione.QuantitaVersata)

        Catch ex As Exception
            ' Errors are logged with the user name and swallowed. A failure leaves the grid cut
            ' off at the last cell added.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_Distinta(ByRef DBData As OdbcConnection, ByRef Container As IContainer, OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            Dim Style As New Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim StyleTesto As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

            Dim TestoContinuaPrg As IText

            ' An outer one-cell table gives 10 vertical and 15 horizontal spacing around the
            ' component table. The real table is nested inside that 100-wide cell.
            Dim TableDistintaHeader As ITable = Container.AddTable()
            TableDistintaHeader.Spacings.Vertical = 10
            TableDistintaHeader.Spacings.Horizontal = 15

            Dim RowDistintaHeader As IRow = TableDistintaHeader.AddRow()
            Dim CellDistintaHeader As ICell = RowDistintaHeader.AddCell()
            CellDistintaHeader.Width = New RelativeWidth(100)
            Dim TableDistinta As ITable = CellDistintaHeader.AddTable()
            ' The inner table draws only its bottom and right edges. Every cell draws its own top
            ' and left edges, so together they form a closed grid.
            TableDistinta.Borders.Bottom = New Border(Pens.Black)
            TableDistinta.Borders.Right = New Border(Pens.Black)
            Dim Divider As Siberix.Report.Table.IDivider = TableDistinta.Divider
            ' The divider gets a fixed height of 15 and a single fully bordered cell. That cell
            ' carries the "continued on next page" notice, centred and bottom-aligned.
            Divider.Height = New FixedHeight(15)
            Divider.Inner = True

            Dim DividerCella As ICell = Divider.AddCell()
            DividerCella.Borders.All = New Border(Pens.Black)
            DividerCella.Alignment.Vertical = Alignment.Bottom
            TestoContinuaPrg = DividerCella.AddText()
            TestoContinuaPrg.Style = StyleTesto
            TestoContinuaPrg.Alignment = TextAlignment.Center
            TestoContinuaPrg.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            ' Column headings are built before the body rows. Both calls swallow their own errors,
            ' so a failing body still leaves the headings with any rows already added.
            PDF_Distinta_Header(TableDistinta)
            PDF_Distinta_Body(DBData, TableDistinta, OrdineProduzione)
        Catch ex As Exception
            ' Errors are logged without the user name, unlike the header, footer and summary
            ' builders, and are not rethrown.
            Utility.LogRecord(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Writes the column-heading band for the component table, one fixed 20-point row. Widths
    ''' 50+8+8+10+8+8+8 total 100. The 10-wide QUANTITA' heading spans the body's 2-wide unit cell
    ''' plus its 8-wide quantity cell.
    ''' </summary>
    Private Sub PDF_Distinta_Header(ByRef TablePrincipale As ITable)
        Try
            Dim Style As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim BrushCella As New Siberix.Graphics.SolidColorBrush(New Color(128, 191, 231))

            ' Repeat makes the headings reappear at the top of each page the component table
            ' continues onto.
            TablePrincipale.Header.Repeat = True
            ' The heading row lives in a table nested inside a single header cell, not in cells
            ' added directly to the header.
            Dim Cell As ICell = TablePrincipale.Header.AddCell()
            Dim Table As ITable = Cell.AddTable()

            Dim Row = Table.AddRow()
            Row.Height = New FixedHeight(20)
            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            ' The first heading has no horizontal alignment set, unlike the centred headings after
            ' it.
            Dim Text As IText = Cell.AddText()
            Text.Style = Style
            Text.AddContent("COMPONENTI DISTINTA ORDINE")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("MAGAZZINO")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("COEFFICIENTE")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("QUANTITA'")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("PRELEVATA")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("RESIDUA")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("MANCANTE")


        Catch ex As Exception
            Utility.LogRecord(ex)
        End Try
    End Sub

    Private Sub PDF_Distinta_Body(ByRef DBData As OdbcConnection, ByRef Table As ITable, OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            Dim SolidColorBrushGray As New SolidColorBrush(Siberix.Graphics.Colors.LightGray)
            Dim SolidColorBrushBrown As New SolidColorBrush(Siberix.Graphics.Colors.Bisque)
            Dim Style As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)


            'Eseguo la stampa dei componenti


            Dim ListaDistinte As ArrayList
            ' Each list item is cast to DistintaOrdine by the For Each. A Nothing list or an item
            ' of another type throws, and the Catch below logs it. Rows already added stay in the
            ' table.
            ListaDistinte = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, OrdineProduzione.Chiave)

            For Each ObjDistinta As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In ListaDistinte
                Dim Row As IRow = Table.AddRow()
                Dim Cell As Table.ICell = Row.AddCell()
                ' Body widths 50+8+8+2+8+8+8+8 also total 100 and line up under the heading cells.
                Cell.Width = New RelativeWidth(50)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Dim Text As IText = Cell.AddText()
                Text.Style = Style
                ' The component's code is followed by the value Utility.GetCodeValue returns for
                ' it from an_prod with CODICE and DESCRIZIONE. That is one database call per
                ' component row.
                Text.AddContent((ObjDistinta.CodiceProdotto & " - " & Utility.GetCodeValue(DBData, "an_prod", ObjDistinta.CodiceProdotto, "CODICE", "DESCRIZIONE") & "").ToString())

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Style = Style
                Text.AddContent(ObjDistinta.Magazzino)

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Style = Style
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                ' N4 always prints four decimals; for example, 0.125 prints as 0.1250, with the
                ' decimal separator taken from the current culture.
                Text.AddContent(ObjDistinta.Coefficiente.ToString("N4"))

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(2)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = Style
                ' The unit cell is only 2 wide. The quantity cell after it has no left border, so
                ' unit and quantity read as one box under QUANTITA'.
                Text.AddContent(ObjDistinta.UnitaMisura)


                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                ' N2 prints two decimals with group separators. For example, 1234.5 prints as
                ' 1,234.50 or 1.234,50 depending on the current culture.
                Text.AddContent(ObjDistinta.Quantita.ToString("N2"))

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                ' A zero picked quantity leaves the cell empty rather than printing 0.00.
                If (ObjDistinta.QuantitaPrelevata > 0) Then Text.AddContent(ObjDistinta.QuantitaPrelevata.ToString("N2"))

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                ' Only a positive residual is printed. Quantity 10 with 4 picked prints 6.00,
                ' while 12 picked gives -2 and leaves the cell empty.
                If (ObjDistinta.Quantita - ObjDistinta.QuantitaPrelevata > 0) Then Text.AddContent((ObjDistinta.Quantita - ObjDistinta.QuantitaPrelevata).ToString("N2"))

                Dim ObjMancante As PWKernel.FunzioniLogistica.Mancante
                ' This makes one shortage query per component row. It passes the ODF order type,
                ' the component's key, the Prodotto component kind, 0 and the order key.
                ObjMancante = FunzioniLogistica.RecuperaMancanteComponenteOrdine(DBData, TelnoVan.TelnoVan.TipoOrdine.ODF, ObjDistinta.Chiave, PWKernel.FunzioniLogistica.TipoComponenteImpegno.Prodotto, 0, ObjDistinta.ChiaveOrdine)
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                ' Only a positive shortage is printed; zero or negative leaves the cell empty.
                If (ObjMancante.QuantitaMancanteSuOrdine > 0) Then Text.AddContent(ObjMancante.QuantitaMancanteSuOrdine.ToString("N2"))
            Next
        Catch ex As Exception
            Utility.LogRecord(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the packaging table with the same wrapper, nested table, border rule and
    ''' continued-on-next-page divider as the component table. Unlike that builder, it rethrows
    ''' errors.
    ''' </summary>
    Private Sub PDF_Imballo(ByRef DBData As OdbcConnection, ByRef Container As IContainer, OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            Dim Style As New Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim StyleTesto As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

            Dim TableImballoHeader As ITable = Container.AddTable()
            TableImballoHeader.Spacings.Vertical = 10
            TableImballoHeader.Spacings.Horizontal = 15

            Dim RowImballoHeader As IRow = TableImballoHeader.AddRow()
            Dim CellImballoHeader As ICell = RowImballoHeader.AddCell()
            CellImballoHeader.Width = New RelativeWidth(100)
            Dim TableImballo As ITable = CellImballoHeader.AddTable()
            ' The table draws only its bottom and right edges; the cells draw top and left, as in
            ' the component table.
            TableImballo.Borders.Bottom = New Border(Pens.Black)
            TableImballo.Borders.Right = New Border(Pens.Black)
            Dim Divider As Siberix.Report.Table.IDivider = TableImballo.Divider
            Divider.Height = New FixedHeight(15)
            Divider.Inner = True

            Dim DividerCella As ICell = Divider.AddCell()
            DividerCella.Borders.All = New Border(Pens.Black)
            DividerCella.Alignment.Vertical = Alignment.Bottom
            Dim TestoContinuaPrg As IText = DividerCella.AddText()
            TestoContinuaPrg.Style = StyleTesto
            TestoContinuaPrg.Alignment = TextAlignment.Center
            TestoContinuaPrg.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            ' Headings come first and are followed by the rows. A heading failure is swallowed,
            ' but a body failure propagates through here.
            PDF_Imballo_Header(TableImballo)
            PDF_Imballo_Body(DBData, TableImballo, OrdineProduzione)
        Catch ex As Exception
            Utility.LogRecord(ex)
            ' The rethrow goes to PDF, which logs and rethrows again, and then StampaReportPDF
            ' logs it and returns Nothing. The same exception is therefore logged at each of these
            ' levels and no file is published.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes the same heading layout as the component table, with widths 50+8+8+10+8+8+8 = 100,
    ''' but with a capacity column in place of the coefficient. Repeat makes the headings reappear
    ''' on each page the table continues onto.
    ''' </summary>
    Private Sub PDF_Imballo_Header(ByRef TablePrincipale As ITable)
        Try
            Dim Style As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim BrushCella As New Siberix.Graphics.SolidColorBrush(New Color(128, 191, 231))

            TablePrincipale.Header.Repeat = True
            Dim Cell As ICell = TablePrincipale.Header.AddCell()
            Dim Table As ITable = Cell.AddTable()

            Dim Row = Table.AddRow()
            Row.Height = New FixedHeight(20)
            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Dim Text As IText = Cell.AddText()
            Text.Style = Style
            Text.AddContent("COMPONENTI IMBALLO ORDINE")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("MAGAZZINO")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("CAPACITA'")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("QUANTITA'")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("PRELEVATA")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("RESIDUA")

            Cell = Row.AddCell()
            Cell.Background.Brush = BrushCella
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Style
            Text.AddContent("MANCANTE")

        Catch ex As Exception
            ' This heading builder logs and swallows errors, unlike its caller and the packaging
            ' body.
            Utility.LogRecord(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row per packaging entry. Either branch below fills the first 50 width units, and
    ''' the remaining cells fill 8+8+2+8+8+8+8 = 50 more.
    ''' </summary>
    Private Sub PDF_Imballo_Body(ByRef DBData As OdbcConnection, ByRef Table As ITable, OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            Dim SolidColorBrushGray As New SolidColorBrush(Siberix.Graphics.Colors.LightGray)
            Dim SolidColorBrushBrown As New SolidColorBrush(Siberix.Graphics.Colors.Bisque)
            Dim Style As New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

            'Eseguo la stampa degli imballi

            Dim ListaImballi As ArrayList
            ' Each item is cast to ImballoOrdine by the For Each. Any exception in this loop is
            ' logged and rethrown, so the whole report fails.
            ListaImballi = FunzioniOrdiniProduzione.RecuperaImballiOrdine(DBData, OrdineProduzione.Chiave)

            For Each ObjImballo As PWKernel.FunzioniOrdiniProduzione.ImballoOrdine In ListaImballi
                ' The row is added before the lookups below. When a lookup throws, the row stays
                ' empty, but the rethrow stops the report from being published.
                Dim Row As IRow = Table.AddRow()
                Dim Cell As ICell
                Dim Text As IText
                Dim ObjProdotto As PWKernel.FunzioniProdotti.Prodotto = Nothing
                Dim ObjMancante As PWKernel.FunzioniLogistica.Mancante

                ' A blank CodiceComponente means the row is described by its packaging group, read
                ' through CodiceGruppoImballi. Otherwise it is described by the product in
                ' CodiceComponente.
                If Trim(ObjImballo.CodiceComponente) = "" Then
                    Dim ObjGruppoImballi As PWKernel.FunzioniAnagrafiche.GruppoImballi = FunzioniAnagrafiche.RecuperaGruppoImballi(DBData, ObjImballo.CodiceGruppoImballi)
                    ' A group lookup that returns a blank code aborts the loop. The Catch
                    ' below logs and rethrows the error, so the report is not published.
                    If Trim(ObjGruppoImballi.Codice) = "" Then Throw New Exception("er_RecuperaGruppoImballi")

                    ' The group row uses one 50-wide cell, with no indent.
                    Cell = Row.AddCell()
                    Cell.Width = New RelativeWidth(50)
                    Cell.Paddings.Vertical = 1
                    Cell.Paddings.Horizontal = 1
                    Cell.Borders.Top = New Border(Pens.Black)
                    Cell.Borders.Left = New Border(Pens.Black)
                    Text = Cell.AddText()
                    Text.Style = Style
                    Text.AddContent(ObjGruppoImballi.Codice & " - " & ObjGruppoImballi.Descrizione)
                Else
                    ' The product is fetched by the component code. Its returned Codice, not
                    ' Nothing, is checked to detect a missing product.
                    ObjProdotto = FunzioniProdotti.PrelevaProdotto(DBData, ObjImballo.CodiceComponente, False, False)
                    ' Same rule as for groups: a product that cannot be found stops the
                    ' remaining packaging rows, and no partial table is published.
                    If Trim(ObjProdotto.Codice) = "" Then Throw New Exception("er_PrelevaProdotto")

                    Cell = Row.AddCell()
                    ' The 3-wide empty cell plus a 47-wide cell without a left border keeps the
                    ' 50-unit total. This indents product rows to the right of group rows.
                    Cell.Width = New RelativeWidth(3)
                    Cell.Paddings.Vertical = 1
                    Cell.Paddings.Horizontal = 1
                    Cell.Borders.Top = New Border(Pens.Black)
                    Cell.Borders.Left = New Border(Pens.Black)
                    Text = Cell.AddText()
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Text.Style = Style
                    Text.AddContent("")

                    Cell = Row.AddCell()
                    Cell.Width = New RelativeWidth(47)
                    Cell.Paddings.Vertical = 1
                    Cell.Paddings.Horizontal = 1
                    Cell.Borders.Top = New Border(Pens.Black)
                    Text = Cell.AddText()
                    Text.Style = Style
                    Text.AddContent(ObjProdotto.Codice & " - " & ObjProdotto.Descrizione & "")
                End If

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Style = Style
                Text.AddContent(ObjImballo.Magazzino)

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                ' Capacity uses N4 like the component coefficient. For example, 2.5 prints as
                ' 2.5000.
                Text.AddContent(ObjImballo.CapacitaImballo.ToString("N4"))

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(2)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = Style
                ' The 2-wide unit cell and the borderless quantity cell after it sit together
                ' under the 10-wide QUANTITA' heading.
                Text.AddContent(ObjImballo.UM)

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                Text.AddContent(ObjImballo.QuantitaImballi.ToString("N2"))

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                ' The used quantity fills the PRELEVATA column and is left empty when zero.
                If (ObjImballo.QuantitaUtilizzata > 0) Then Text.AddContent(ObjImballo.QuantitaUtilizzata.ToString("N2"))

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                ' Only a positive residual is printed. For example, 20 packages with 5 used prints
                ' 15.00, while 5 with 8 used leaves the cell empty.
                If (ObjImballo.QuantitaImballi - ObjImballo.QuantitaUtilizzata > 0) Then Text.AddContent((ObjImballo.QuantitaImballi - ObjImballo.QuantitaUtilizzata).ToString("N2"))

                ' This uses the same shortage query as for components, but with the Imballo
                ' component kind and the packaging entry's own key.
                ObjMancante = FunzioniLogistica.RecuperaMancanteComponenteOrdine(DBData, TelnoVan.TelnoVan.TipoOrdine.ODF, ObjImballo.Chiave, PWKernel.FunzioniLogistica.TipoComponenteImpegno.Imballo, 0, ObjImballo.ChiaveOrdine)
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Borders.Top = New Border(Pens.Black)
                Cell.Borders.Left = New Border(Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                ' Only a positive shortage is printed.
                If (ObjMancante.QuantitaMancanteSuOrdine > 0) Then Text.AddContent(ObjMancante.QuantitaMancanteSuOrdine.ToString("N2"))
            Next
        Catch ex As Exception
            Utility.LogRecord(ex)
            ' The rethrow makes any packaging row failure abort the whole report, not just this
            ' table.
            Throw
        End Try

    End Sub

End Class
