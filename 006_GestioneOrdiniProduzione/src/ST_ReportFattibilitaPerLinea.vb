' Builds an A4 landscape PDF that lists the open production orders of one production line, grouped
' by year and week, with the components each order is missing and a totals row for each week.
' StampaReportPDF opens an ODBC connection from the login, chooses the output path and passes both
' to PDF. PDF adds a page header with the line description, a footer with the print time and page
' numbers, and then the body. The body reads dt_ordprz sorted by year, week, delivery date and
' order number, and writes one row per order. It keeps running sums of the ordered and residual
' quantities and writes them as a totals row whenever the year or week changes. Labels come from
' the Language dictionary loaded in the constructor, with built-in text when a key is missing.
Imports System.Data.Odbc
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports Siberix.Graphics
''' <summary>
''' Holds the login, the translation dictionary and the decimal count that every writer below uses.
''' The constructor sets all of these, so StampaReportPDF can then be called for any line code. All
''' writers share one open connection passed down from StampaReportPDF, and none of them opens its
''' own.
''' </summary>
Public Class ST_ReportFattibilitaPerLinea

    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label translations keyed by lowercase words such as 'anno', 'settimana' or 'totsett'. Every
    ''' lookup calls ContainsKey first and otherwise prints fallback text, so a missing entry
    ''' changes only the wording and never fails the report.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    Private ListaParametri As Dictionary(Of String, String) = Nothing
    Private ListaFunzioni As Dictionary(Of String, String) = Nothing
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniDistintaBase As PWKernel.FunzioniDistintaBase
    Private FunzioniRichieste As PWKernel.FunzioniRichieste
    ''' <summary>
    ''' Number of decimals for the programmed, produced, scrap, delivered and residual columns, used
    ''' through the format "N" &amp; NumeroDecimali, so 2 gives "N2" and 0 gives "N0". The ordered
    ''' quantity and its weekly total use plain "N" and ignore this value.
    ''' </summary>
    Private NumeroDecimali As Integer

    ''' <summary>
    ''' Reads NUMERODECIMALI first from the parameter list and then from the function list, so a
    ''' non-blank function entry overrides the parameter entry: parameter "3" with function "1"
    ''' leaves NumeroDecimali at 1. Both dictionaries must be non-null. A non-numeric value makes
    ''' Integer.Parse throw straight out of the constructor, because nothing here catches it.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ListaParametriValue As Dictionary(Of String, String), ByVal ListaFunzioniValue As Dictionary(Of String, String), ByVal IndirizzoDictionary As String)

        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        ListaParametri = ListaParametriValue
        ListaFunzioni = ListaFunzioniValue
        NumeroDecimali = 0
        ' String.Concat with an empty string turns a Nothing entry into empty text. A key that is
        ' present but blank is therefore treated like a missing key, and the default of 0 decimals
        ' stays.
        If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso String.Concat(ListaParametri.Item("NUMERODECIMALI"), "").Trim <> "" Then
            NumeroDecimali = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
        End If
        If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso String.Concat(ListaFunzioni.Item("NUMERODECIMALI"), "").Trim <> "" Then
            NumeroDecimali = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
        End If
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDistintaBase = New PWKernel.FunzioniDistintaBase(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniRichieste = New PWKernel.FunzioniRichieste(Login)
        ' Loads the 'report' translations for the login's language, lowercased. PDF_Body,
        ' PDF_Body_Header, PDF_Body_Dati and PDF_Body_Dati_TotSettimana read this dictionary
        ' through the Language field.
        Language = Utility.GetDictionary(Login.Lingua.ToLower, IndirizzoDictionary, "report")

    End Sub

    ''' <summary>
    ''' Returns the path of the generated PDF, or Nothing when opening the connection, building the
    ''' path, building the report or publishing it throws. PDF logs its exceptions and passes them
    ''' on, so a failure while building the report also produces Nothing here.
    ''' </summary>
    Public Function StampaReportPDF(ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String) As String

        ' The connection is created outside the Try so that the Finally block can check its state
        ' whichever step fails, including Open itself.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Filename As String
            ' The file name depends only on the line code. Every run for the same line therefore
            ' targets the same path in the generic folder returned by CreatePath, and two lines
            ' give two different files.
            Filename = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "ReportFattibilitaPerLineaProduzione_" & LineaProduzione & ".pdf"
            ' PDF rethrows whatever stops the body, so reaching the next line means Publish has
            ' run.
            PDF(DBData, Filename, LineaProduzione, FiltraSettimana, FiltraAnno)
            DBData.Close()
            Return Filename
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Logs under 'PWNET'. A body failure has already been logged by PDF_Body_Dati,
            ' PDF_Body and PDF, so one failure can leave up to four log records.
            Return Nothing
        Finally
            ' Needed on the failure paths: an exception after Open leaves the connection open, and
            ' this closes it. On success the connection is already closed, and the check avoids a
            ' second Close.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds the report in a fixed order: page setup, repeating header, repeating footer, then a
    ''' data container filled by PDF_Body, and Publish last. PDF_Body rethrows, so a failure while
    ''' reading orders skips Publish and no file is written. The header and footer writers swallow
    ''' their own exceptions, so a failure there still publishes a report without that part.
    ''' </summary>
    Private Sub PDF(ByRef DBData As OdbcConnection, ByVal IndirizzoFile As String, ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String)

        Try
            Dim Report As New Siberix.Report.Report
            Dim Section As ISection = Report.AddSection
            Section.PageSize = PageSizes.A4
            Section.PageOrientation = PageOrientation.Landscape
            PDF_Header(DBData, Section, LineaProduzione)
            PDF_Footer(Section, LineaProduzione)
            Dim Container As IContainer = Section.AddContainer("ContainerDati")
            ' Light blue fill shared by every column-heading cell. It is passed through PDF_Body
            ' to PDF_Body_Header and is not used for data rows.
            Dim BrushHeader As New SolidColorBrush(New Color(128, 191, 231))
            PDF_Body(DBData, Container, LineaProduzione, FiltraSettimana, FiltraAnno, BrushHeader)
            ' The only step that writes to IndirizzoFile. Every row and cell must already be added
            ' by this point.
            Report.Publish(IndirizzoFile, FileFormat.Pdf)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Sets a repeating 15-high footer with the line code and the print time, and numbers the
    ''' section's pages. Any exception is logged under the user name and not rethrown, so PDF goes
    ''' on and can publish a report without footer or numbering.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As ISection, ByVal LineaProduzione As String)

        Try
            Dim RigaFont As New Text.Style(New Font("Arial", 8), Brushes.Black)
            Dim Footer As IFooter = Section.AddFooter
            Footer.Repeat = True
            Footer.Height = 15
            ' Places the text inside the footer band. The page numbers are positioned separately
            ' through PageNumbering.OffsetY below, not by this element.
            Dim TextElement As IText = Footer.AddText(20.0F, -2.5F)
            TextElement.Style = RigaFont
            TextElement.Alignment = Siberix.Report.TextAlignment.Left
            ' The date and time come from two separate DateTime.Now reads taken while the report
            ' is being built, before Publish.
            TextElement.AddContent("Linea produzione " & LineaProduzione & " -  Riservato e confidenziale -  Stampa del " & System.DateTime.Now.ToString("dd/MM/yyyy") & " Ora: " & System.DateTime.Now.ToString("HH:mm"))
            Dim Numerazione As New PageNumbering()
            ' The template reads as page {0} of {1}, and the page numbering fills in both
            ' placeholders.
            Numerazione.Template = "Pagina {0} di {1}"
            Numerazione.Style = RigaFont
            Numerazione.OffsetY = 10
            ' With Continue and SkipFirst both False, numbering for this section starts afresh and
            ' the first page is numbered too.
            Numerazione.Continue = False
            Numerazione.SkipFirst = False
            Section.PageNumbering = Numerazione
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Writes the line code and its description into a repeating 50-high header. The description is
    ''' looked up in an_prz_linee by CODICE on the shared connection. Any exception, including a
    ''' failed lookup, is logged under the user name and swallowed, so the header is left without
    ''' text and the report goes on.
    ''' </summary>
    Private Sub PDF_Header(ByRef DBData As OdbcConnection, ByRef Section As ISection, ByVal LineaProduzione As String)

        Try
            Dim StyleNomeAzienda As New Text.Style(New Font("Arial", 16, FontStyle.Bold), Brushes.Black)
            StyleNomeAzienda.Font.Italic = True
            Dim StyleIntestazione As New Text.Style(New Font("Arial", 6, FontStyle.Bold), Brushes.Black)
            Dim RigaFont As New Text.Style(New Font("Arial", 4), Brushes.Black)

            Dim Header As IHeader = Section.AddHeader
            Header.Repeat = True
            Header.Height = 50
            Dim TextElement As IText = Header.AddText(120.0F, 20.0F)
            TextElement.Style = StyleNomeAzienda
            TextElement.Alignment = Siberix.Report.TextAlignment.Left
            ' This local is declared inside the Try block, so it hides the class field only there.
            ' The Catch below is a separate block and uses the class field.
            Dim Utility As New TelnoVan.TelnoVan(Login)
            Dim Linea As String
            ' The trailing & "" turns a Nothing description into empty text, so an unknown code
            ' prints as the code followed by " - ".
            Linea = LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "") & ""
            ' Limits the combined text to 25 characters plus "..". For example, a 3-character
            ' code, " - " and a 30-character description make 36 characters, of which the first 25
            ' are kept.
            If Linea.Length > 25 Then
                TextElement.AddContent("Linea produzione: " & Linea.Substring(0, 25) & "..")
            Else
                TextElement.AddContent("Linea produzione: " & Linea)
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the body frame: an outer table with one full-width cell holds the inner table
    ''' TableDati2, which receives the column headings and every data row. The inner table's divider
    ''' carries the "continues on next page" text. Unlike the header and footer writers, this method
    ''' logs and rethrows any exception, so PDF skips publishing.
    ''' </summary>
    Public Sub PDF_Body(ByRef DBData As OdbcConnection, ByRef Container As IContainer, ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String, ByVal BrushHeader As SolidColorBrush)

        Try
            Dim Style As New Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim StyleRiga As New Text.Style(New Font("Arial", 8), Brushes.Black)
            'Questa è la tabella che partiziona la pagina e nella prima riga inserisce la tabella vera e propria
            Dim TableDati As ITable = Container.AddTable
            ' These spacings apply to the outer table only. The inner table's cells set their own
            ' paddings.
            TableDati.Spacings.Vertical = 10
            TableDati.Spacings.Horizontal = 15

            Dim RowT As IRow = TableDati.AddRow
            Dim CellT As ICell = RowT.AddCell
            ' RelativeWidth(100) gives the single cell the whole container width, so the inner
            ' table's relative widths are fractions of the full page width.
            CellT.Width = New RelativeWidth(100)
            Dim TableDati2 As ITable = CellT.AddTable

            Dim DividerTable As IDivider = TableDati2.Divider
            DividerTable.Height = New FixedHeight(15)
            DividerTable.Inner = True

            Dim CellContinua As ICell = DividerTable.AddCell()
            ' The 98 + 2 split matches every row of the inner table. The bordered columns take 98
            ' units, and a borderless 2-unit column on the right holds the 'C' marker of the data
            ' rows.
            CellContinua.Width = New RelativeWidth(98)
            CellContinua.Borders.All = New Border(Pens.Black)
            CellContinua.Alignment.Vertical = Alignment.Bottom
            Dim TextContinua As Text.IText = CellContinua.AddText()
            TextContinua.Style = StyleRiga
            TextContinua.Alignment = Siberix.Report.TextAlignment.Center
            ' When the translation is missing, a fixed Italian line is printed instead.
            If Language.ContainsKey("continuaprossimapag") Then
                TextContinua.AddContent(Language.Item("continuaprossimapag"))
            Else
                TextContinua.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
            End If
            CellContinua = DividerTable.AddCell()
            ' Borderless filler for the 2-unit marker column, so the bordered divider cell lines
            ' up with the bordered columns above it.
            CellContinua.Width = New RelativeWidth(2)
            CellContinua.Alignment.Vertical = Alignment.Bottom

            'PIANO DI LAVORO Intestazione Colonne
            PDF_Body_Header(TableDati2, BrushHeader)
            'PIANO DI LAVORO DATI
            PDF_Body_Dati(DBData, TableDati2, LineaProduzione, FiltraSettimana, FiltraAnno)

        Catch Ex As Exception
            Utility.LogRecord(Ex, "PWNET")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Adds a repeating column heading to the inner table. One header cell holds a nested one-row
    ''' table whose relative widths 4, 4, 6, 8, 23, 10, 7, 7, 5, 7, 7, 10 and 2 add up to 100. Each
    ''' label comes from Language, and the key itself is the fallback. Exceptions are logged and
    ''' swallowed, so a failure leaves the heading incomplete but lets the listing go on.
    ''' </summary>
    Private Sub PDF_Body_Header(ByRef TablePrincipale As ITable, ByVal BrushHeader As SolidColorBrush)

        Try
            Dim StyleIntestazione As New Text.Style(New Font("Arial", 8), Brushes.Black)
            ' Intestazione
            TablePrincipale.Header.Repeat = True
            Dim CellH As ICell
            Dim RowH As IRow
            Dim Text As IText
            ' The header gets a single cell holding a nested table. CellH is then reused for each
            ' heading cell in that nested table's only row.
            CellH = TablePrincipale.Header.AddCell()
            Dim Tabella As ITable = CellH.AddTable()
            RowH = Tabella.AddRow()
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            CellH.Width = New RelativeWidth(4)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            ' Each heading has top and left borders only. The left border of the next cell draws
            ' the separator, so no heading repeats its neighbour's line.
            CellH.Borders.Left = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("anno") Then
                Text.AddContent(Language.Item("anno"))
            Else
                Text.AddContent("anno")
            End If
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            CellH.Width = New RelativeWidth(4)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            CellH.Borders.Left = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("settimana") Then
                Text.AddContent(Language.Item("settimana"))
            Else
                Text.AddContent("settimana")
            End If
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            CellH.Width = New RelativeWidth(6)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            CellH.Borders.Left = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("nordine") Then
                Text.AddContent(Language.Item("nordine"))
            Else
                Text.AddContent("nordine")
            End If
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            CellH.Width = New RelativeWidth(8)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            CellH.Borders.Left = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("consegna") Then
                Text.AddContent(Language.Item("consegna"))
            Else
                Text.AddContent("consegna")
            End If
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            CellH.Width = New RelativeWidth(23)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            CellH.Borders.Left = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("prodotto") Then
                Text.AddContent(Language.Item("prodotto"))
            Else
                Text.AddContent("prodotto")
            End If
            'cella -------------------------------------
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            ' This 10-unit heading spans two data columns: PDF_Body_Dati splits the same space
            ' into a 3-unit UM cell and a 7-unit ordered quantity cell.
            CellH.Width = New RelativeWidth(10)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            CellH.Borders.Left = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("quantita") Then
                Text.AddContent(Language.Item("quantita"))
            Else
                Text.AddContent("quantita")
            End If
            'cella -------------------------------------
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            CellH.Width = New RelativeWidth(7)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            CellH.Borders.Left = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("programmata") Then
                Text.AddContent(Language.Item("programmata"))
            Else
                Text.AddContent("programmata")
            End If
            'cella -------------------------------------
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            CellH.Width = New RelativeWidth(7)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            CellH.Borders.Left = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("prodotta") Then
                Text.AddContent(Language.Item("prodotta"))
            Else
                Text.AddContent("prodotta")
            End If
            'cella -------------------------------------
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            CellH.Width = New RelativeWidth(5)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            CellH.Borders.Left = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("scarti") Then
                Text.AddContent(Language.Item("scarti"))
            Else
                Text.AddContent("scarti")
            End If
            'cella -------------------------------------
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            CellH.Width = New RelativeWidth(7)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            CellH.Borders.Left = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("versata") Then
                Text.AddContent(Language.Item("versata"))
            Else
                Text.AddContent("versata")
            End If
            'cella -------------------------------------
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            CellH.Width = New RelativeWidth(7)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            CellH.Borders.Left = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("residua") Then
                Text.AddContent(Language.Item("residua"))
            Else
                Text.AddContent("residua")
            End If
            'cella -------------------------------------
            CellH = RowH.AddCell()
            CellH.Background.Brush = BrushHeader
            CellH.Width = New RelativeWidth(10)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top
            CellH.Borders.Top = New Border(Pens.Black)
            CellH.Borders.Left = New Border(Pens.Black)
            ' Only the notes heading adds a right border, which closes the bordered box before the
            ' marker column.
            CellH.Borders.Right = New Border(Pens.Black)
            Text = CellH.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleIntestazione
            If Language.ContainsKey("nota") Then
                Text.AddContent(Language.Item("nota"))
            Else
                Text.AddContent("nota")
            End If
            'cella -------------------------------------
            CellH = RowH.AddCell()
            ' Borderless 2-unit cell matching the marker column of the data rows, so the heading
            ' widths add up to the same 100 units as the rows below.
            CellH.Width = New RelativeWidth(2)
            CellH.Paddings.Vertical = 1
            CellH.Paddings.Horizontal = 1
            CellH.Alignment.Vertical = Alignment.Top

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try

    End Sub

    ''' <summary>
    ''' Writes one row per open order, a missing-components block under it, a spacer, and a totals
    ''' row whenever the week changes. Any exception ends the listing and is passed to the caller,
    ''' so no report is published.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As OdbcConnection, ByRef Table As ITable, ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String)

        ' Any exception thrown inside this block, from the query, a parse, a lookup or the layout
        ' calls, reaches the Catch at the end, which logs it and rethrows it.
        Try

            Dim BrushAperti As New SolidColorBrush(Colors.LightGray)
            Dim BrushChiusi As New SolidColorBrush(Colors.Bisque)
            Dim StyleRiga As New Text.Style(New Font("Arial", 8), Brushes.Black)
            ' 6-point style for the missing-component rows and the blank spacer row under each
            ' order.
            Dim StyleBlueRigaSmall As New Text.Style(New Font("Arial", 6), Brushes.Black)
            'inserisce tutte le righe della tabella piano di lavoro ordine per settimana ordine e codice prodotto
            Dim DataTableOrdini As DataTable

            Dim OdbcDataTableOrdini As OdbcDataAdapter
            Dim Sqlstring As String
            ' Holds the week of the previous order row as text, and AnnoClassificazioneCorrente
            ' holds its year. Both start empty, so the first row never triggers a totals row.
            ' QuantitaInOrdineSett and QuantitaResiduaSett collect the sums for that week until it
            ' changes.
            Dim SettimanaClassificazioneCorrente As String
            Dim AnnoClassificazioneCorrente As String = ""
            Dim QuantitaInOrdineSett As Decimal

            Dim QuantitaResiduaSett As Decimal
            Dim RowT As IRow
            Dim CellT As ICell
            Dim Text As IText

            SettimanaClassificazioneCorrente = ""
            QuantitaInOrdineSett = 0
            QuantitaResiduaSett = 0
            ' Selects the rows of dt_ordprz with an empty STATO, the requested line and
            ' STATOORDINE other than 'F'. SQL_CALC_FOUND_ROWS is a MySQL modifier and does not
            ' change which rows come back.
            Sqlstring = "SELECT SQL_CALC_FOUND_ROWS * FROM dt_ordprz WHERE STATO=''"
            Sqlstring += " AND LINEAPRODUZIONE=?"
            Sqlstring += " AND STATOORDINE<>'F'"
            ' The week and year filter applies only when both values are non-blank. If only one of
            ' them is given, every open order of the line is listed.
            Dim FiltroSettimanaAnno As Boolean = String.Concat(FiltraSettimana, "").Trim <> "" And String.Concat(FiltraAnno, "").Trim <> ""
            If FiltroSettimanaAnno Then
                ' Keeps orders up to the given week of the given year, plus every order from
                ' earlier years. For week 10 of year 2023, it keeps weeks 1 to 10 of 2023 and all
                ' of 2022 and before, and drops week 11 of 2023 onwards and every later year.
                Sqlstring += " AND ((SETTIMANA<=? AND ANNO=?) OR ANNO<?)"
            End If
            ' The sort by year and then week makes the grouping below work. The totals logic
            ' compares each row only with the one before it, so the rows of one week must be next
            ' to each other.
            Sqlstring += " ORDER BY ANNO,SETTIMANA,DATACONSEGNARICHIESTA,NUMEROORDINE ASC"

            OdbcDataTableOrdini = New OdbcDataAdapter(Sqlstring, DBData)
            ' ODBC binds ? placeholders by position, not by the names given here. These
            ' AddWithValue calls must therefore stay in placeholder order: line, week, year, then
            ' year again.
            OdbcDataTableOrdini.SelectCommand.Parameters.AddWithValue("@LINEAPRODUZIONE", String.Concat(LineaProduzione, ""))
            If FiltroSettimanaAnno Then
                ' Integer.Parse throws on non-numeric week or year text. The Catch at the end of
                ' this method logs it and passes it on, so no report is published.
                OdbcDataTableOrdini.SelectCommand.Parameters.AddWithValue("@SETTIMANA", Integer.Parse(FiltraSettimana.Trim))
                OdbcDataTableOrdini.SelectCommand.Parameters.AddWithValue("@ANNO", Integer.Parse(FiltraAnno.Trim))
                ' The same year fills the third placeholder, so ANNO<? compares against the
                ' requested year itself.
                OdbcDataTableOrdini.SelectCommand.Parameters.AddWithValue("@ANNOPRECEDENTE", Integer.Parse(FiltraAnno.Trim))
            End If
            DataTableOrdini = New DataTable
            OdbcDataTableOrdini.Fill(DataTableOrdini)
            ' For each order row, the loop writes, in order: a totals row for the previous week
            ' when the week has changed, the order row with its possible 'C' marker, one row per
            ' missing component, and a blank spacer row.
            For Each rigaOrdine As DataRow In DataTableOrdini.Rows
                ' (Cambiamento settimana) STAMPO DATI TOTALE SETTIMANA E INIZIO NUOVA SETTIMANA
                If SettimanaClassificazioneCorrente.Trim <> "" Then
                    ' A change in either week or year closes the previous group. For rows of weeks
                    ' 5, 5 and 6, two order rows are written, then a totals row for week 5 comes
                    ' just before the week-6 row, and both sums restart from zero. The year check
                    ' separates equal week numbers in different years.
                    If SettimanaClassificazioneCorrente <> rigaOrdine("SETTIMANA") OrElse AnnoClassificazioneCorrente <> (rigaOrdine("ANNO") & "") Then
                        'STAMPO DATI PER CAMBIAMENTO SETTIMANA
                        PDF_Body_Dati_TotSettimana(DBData, Table, SettimanaClassificazioneCorrente, QuantitaInOrdineSett, QuantitaResiduaSett)
                        QuantitaInOrdineSett = 0
                        QuantitaResiduaSett = 0
                    End If
                End If

                ' Aggiungo A o C
                Dim OrdineChiuso As Boolean = False
                ' Goes through the links between this order row, found by its CHIAVE, and
                ' requests, skipping links whose ChiaveRichiesta is 0 or less. If any linked
                ' request is of type ClienteCampione, OrdineChiuso becomes True and the row gets
                ' 'C' in its marker column.
                For Each Var As PWKernel.FunzioniRichieste.RichiestaRigaOrdineLegame In FunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBData, 0, rigaOrdine("CHIAVE"), TelnoVan.TelnoVan.TipoOrdine.ProduzioneProdotti)
                    If Var.ChiaveRichiesta > 0 Then
                        Dim Richiesta As PWKernel.FunzioniRichieste.Richiesta
                        Richiesta = FunzioniRichieste.RecuperaRichiesta(DBData, Var.ChiaveRichiesta, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

                        If Richiesta.Chiave <= 0 Then
                            ' Throwing here stops the whole loop: the Catch at the end of this
                            ' method logs it and passes it on, so the PDF is not published.
                            Throw New Exception("er_RecuperaRichiesta")
                        Else
                            If Richiesta.TipoRichiesta = PWKernel.FunzioniRichieste.TipoRichiesta.ClienteCampione Then
                                OrdineChiuso = True
                            End If
                        End If
                    End If
                Next

                ' Aggiungo riga in tabella
                RowT = Table.AddRow()

                ' Anno e numero settimana
                CellT = RowT.AddCell()
                ' Cell widths repeat the heading widths, except that the 10-unit 'quantita'
                ' heading is split into UM (3) and ordered quantity (7). The row's widths add up
                ' to 100.
                CellT.Width = New RelativeWidth(4)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText()
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.AddContent(rigaOrdine("ANNO").ToString)
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(4)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText()
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.AddContent(rigaOrdine("SETTIMANA").ToString)

                ' Numero ordine
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(6)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText()
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.AddContent(rigaOrdine("NUMEROORDINE").ToString)

                ' Data consegna
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(8)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                ' The value is parsed with the yyyyMMdd pattern and shown as dd/MM/yyyy only when
                ' Utility.IsDate accepts it; otherwise the cell stays blank. ParseExact throws if
                ' the text is not in exactly that pattern, and this ends the listing through the
                ' Catch.
                If Utility.IsDate(rigaOrdine("DATACONSEGNARICHIESTA")) Then
                    Dim DataConsegna As DateTime
                    DataConsegna = System.DateTime.ParseExact(rigaOrdine("DATACONSEGNARICHIESTA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                    Text.AddContent(DataConsegna.ToString("dd/MM/yyyy"))
                End If

                ' Prodotto
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(23)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Looks up the product description in an_prod by CODICE on the shared connection,
                ' with one query for each order row. A Nothing description leaves just the code
                ' and " - ".
                Text.AddContent((rigaOrdine("CODICEPRODOTTO") & " - " & Utility.GetCodeValue(DBData, "an_prod", rigaOrdine("CODICEPRODOTTO"), "CODICE", "DESCRIZIONE", True, Nothing, "") & "").ToString)

                ' UM
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(3)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.AddContent((rigaOrdine("UM") & "").ToString)

                ' Quantita ordinata
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(7)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                ' Plain "N" uses the current culture's default number of decimals rather than
                ' NumeroDecimali. Empty QUANTITA text makes Decimal.Parse throw, which ends the
                ' listing.
                Text.AddContent(Decimal.Parse(rigaOrdine("QUANTITA") & "").ToString("N"))
                ' Adds the ordered quantity to the current week's sum, which
                ' PDF_Body_Dati_TotSettimana prints when the week changes or the rows run out.
                QuantitaInOrdineSett = QuantitaInOrdineSett + Decimal.Parse(rigaOrdine("QUANTITA") & "")

                ' Quantita programmata
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(7)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                ' A zero quantity leaves the cell blank. Any other value, including a negative
                ' one, is shown with NumeroDecimali decimals. The produced, scrap and delivered
                ' columns below follow the same rule.
                If Decimal.Parse(rigaOrdine("QUANTITAPROGRAMMATA")) <> 0 Then
                    Text.AddContent(Decimal.Parse(rigaOrdine("QUANTITAPROGRAMMATA")).ToString("N" & NumeroDecimali))
                End If

                ' Quantita prodotta
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(7)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                If Decimal.Parse(rigaOrdine("QUANTITAPRODOTTA")) <> 0 Then
                    Text.AddContent(Decimal.Parse(rigaOrdine("QUANTITAPRODOTTA")).ToString("N" & NumeroDecimali))
                End If

                ' Scarto
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(5)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                If Decimal.Parse(rigaOrdine("QUANTITASCARTI")) <> 0 Then
                    Text.AddContent(Decimal.Parse(rigaOrdine("QUANTITASCARTI")).ToString("N" & NumeroDecimali))
                End If

                ' Quantita versata
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(7)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                If Decimal.Parse(rigaOrdine("QUANTITAVERSATA")) <> 0 Then
                    Text.AddContent(Decimal.Parse(rigaOrdine("QUANTITAVERSATA")).ToString("N" & NumeroDecimali))
                End If

                ' Residua
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(7)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                Text = CellT.AddText
                Text.Style = StyleRiga
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Dim QuantitaResiduaRiga As Decimal
                QuantitaResiduaRiga = 0
                ' The residual is the ordered quantity minus the delivered quantity, unless the
                ' order state is 'F', in which case it stays 0.
                If (rigaOrdine("STATOORDINE") & "").trim <> "F" Then
                    QuantitaResiduaRiga = Decimal.Parse(rigaOrdine("QUANTITA") - rigaOrdine("QUANTITAVERSATA"))
                End If
                ' Only a positive residual is printed, but the sum below adds the value as it is.
                ' For example, ordered 100 and delivered 120 give -20: the row shows nothing, and
                ' the week's residual total drops by 20.
                If QuantitaResiduaRiga > 0 Then
                    Text.AddContent(QuantitaResiduaRiga.ToString("N" & NumeroDecimali))
                End If
                QuantitaResiduaSett = QuantitaResiduaSett + QuantitaResiduaRiga

                'Note
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(10)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                CellT.Borders.Top = New Border(Pens.Black)
                CellT.Borders.Left = New Border(Pens.Black)
                CellT.Borders.Right = New Border(Pens.Black)
                Text = CellT.AddText
                Text.Style = StyleRiga
                ' The notes cell gets no content. Its right border closes the bordered part of the
                ' row before the marker column.
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

                'AC
                CellT = RowT.AddCell()
                CellT.Width = New RelativeWidth(2)
                CellT.Paddings.Vertical = 1
                CellT.Paddings.Horizontal = 1
                CellT.Alignment.Vertical = Alignment.Top
                ' Only 'C' is ever written here. A row with no ClienteCampione request gets an
                ' empty marker cell.
                If OrdineChiuso Then
                    Text = CellT.AddText()
                    Text.Style = StyleRiga
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text.AddContent("C")
                End If

                ' Stores this row's week and year for the change check on the next row. They are
                ' set before the missing-component rows, so the spacer check below sees this row's
                ' week.
                SettimanaClassificazioneCorrente = rigaOrdine("SETTIMANA")
                AnnoClassificazioneCorrente = rigaOrdine("ANNO") & ""
                Dim Mancanti As PWKernel.FunzioniLogistica.Mancante
                Dim FunzioniLogistica As New PWKernel.FunzioniLogistica(Login)
                Dim listaMancanti As List(Of PWKernel.FunzioniLogistica.Mancante)
                ' A new FunzioniLogistica is built for each order row and asked for the missing
                ' components of this order's CHIAVE. No connection is passed to it from here. Each
                ' entry in the list adds one more row under the order.
                listaMancanti = FunzioniLogistica.RecuperaListaMancantiOrdine(TelnoVan.TelnoVan.TipoOrdine.ProduzioneProdotti, 0, rigaOrdine("CHIAVE"))
                For Each Mancanti In listaMancanti
                    RowT = Table.AddRow()
                    ' Missing-component rows use their own widths: 8, 6, 8, 23, 10, 3, 5, 5, 5, 5,
                    ' 5, 15 and 2, adding up to 100. The first four line up with year plus week,
                    ' order number, delivery and product. The cells after those do not follow the
                    ' order columns.
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(8)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Black)
                    ' Gray top and inner borders mark these rows as part of the order above, which
                    ' uses black borders.
                    CellT.Borders.Top = New Border(Pens.Gray)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(6)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Gray)
                    CellT.Borders.Top = New Border(Pens.Gray)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    If Language.ContainsKey("mancante") Then
                        Text.AddContent(Language.Item("mancante"))
                    Else
                        Text.AddContent("Mancante")
                    End If
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(8)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Gray)
                    CellT.Borders.Top = New Border(Pens.Gray)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    If Language.ContainsKey("settimana") Then
                        ' The translated label is followed by a space and then the week number of
                        ' the shortage.
                        Text.AddContent(Language.Item("settimana") & " " & Mancanti.Settimana)
                    Else
                        Text.AddContent("Sett. " & Mancanti.Settimana)
                    End If
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(23)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Gray)
                    CellT.Borders.Top = New Border(Pens.Gray)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    Text.AddContent(Mancanti.CodiceProdotto & " - " & Mancanti.DescrizioneProdotto)
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(10)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Gray)
                    CellT.Borders.Top = New Border(Pens.Gray)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    If Language.ContainsKey("magazzino") Then
                        Text.AddContent(Language.Item("magazzino") & " " & Mancanti.MagazzinoImpegno)
                    Else
                        Text.AddContent("Mag. " & Mancanti.MagazzinoImpegno)
                    End If
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(3)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Gray)
                    CellT.Borders.Top = New Border(Pens.Gray)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    Text.AddContent(Mancanti.UM)
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(5)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Gray)
                    CellT.Borders.Top = New Border(Pens.Gray)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    ' Stock in the committed warehouse, printed with the fixed format "N2"
                    ' whatever NumeroDecimali is. The two shortage amounts below also use "N2".
                    Text.AddContent(Mancanti.GiacenzaMagImpegno.ToString("N2"))
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(5)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Gray)
                    CellT.Borders.Top = New Border(Pens.Gray)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    If Language.ContainsKey("mord") Then
                        Text.AddContent(Language.Item("mord"))
                    Else
                        Text.AddContent("M.Ord.")
                    End If
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(5)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Gray)
                    CellT.Borders.Top = New Border(Pens.Gray)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    ' Quantity missing for this order, placed right after its 'M.Ord.' label cell.
                    Text.AddContent(Mancanti.QuantitaMancanteSuOrdine.ToString("N2"))
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(5)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Gray)
                    CellT.Borders.Top = New Border(Pens.Gray)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    If Language.ContainsKey("msett") Then
                        Text.AddContent(Language.Item("msett"))
                    Else
                        Text.AddContent("M.Sett.")
                    End If
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(5)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Gray)
                    CellT.Borders.Top = New Border(Pens.Gray)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    ' Quantity missing over the week, placed right after its 'M.Sett.' label cell.
                    Text.AddContent(Mancanti.QuantitaMancanteSettimana.ToString("N2"))
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(15)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Left = New Border(Pens.Gray)
                    CellT.Borders.Top = New Border(Pens.Gray)
                    CellT.Borders.Right = New Border(Pens.Black)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    If Language.ContainsKey("lineaapp") Then
                        ' Shows the type of supply line followed by the supply line itself,
                        ' separated by " - ".
                        Text.AddContent(Language.Item("lineaapp") & " " & Mancanti.TipoLineaApprovvigionamento & " - " & Mancanti.LineaApprovvigionamento)
                    Else
                        Text.AddContent("Linea App. " & Mancanti.TipoLineaApprovvigionamento & " - " & Mancanti.LineaApprovvigionamento)
                    End If
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(2)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                Next

                ' Adds a blank 98 + 2 spacer row with a top border after each order and its
                ' missing-component rows. The week was just set from this row, so only a blank
                ' SETTIMANA skips the spacer.
                If String.Concat(SettimanaClassificazioneCorrente, "").Trim <> "" Then
                    RowT = Table.AddRow()
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(98)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                    CellT.Borders.Top = New Border(Pens.Black)
                    Text = CellT.AddText
                    Text.Style = StyleBlueRigaSmall
                    ' The newline gives the empty spacer row its height.
                    Text.AddContent(System.Environment.NewLine)
                    CellT = RowT.AddCell()
                    CellT.Width = New RelativeWidth(2)
                    CellT.Paddings.Vertical = 1
                    CellT.Paddings.Horizontal = 1
                    CellT.Alignment.Vertical = Alignment.Top
                End If
            Next
            ' STAMPO DATI ULTIMA SETTIMANA
            If String.Concat(SettimanaClassificazioneCorrente, "").Trim <> "" Then
                ' The loop prints totals only when a later row starts a new week, so the last
                ' group is printed here. With no rows at all, no week was seen, no totals row
                ' appears, and the table holds only the column headings and the divider.
                PDF_Body_Dati_TotSettimana(DBData, Table, SettimanaClassificazioneCorrente, QuantitaInOrdineSett, QuantitaResiduaSett)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Rethrowing stops PDF_Body and PDF before Publish, so a partial listing is never
            ' written to a file.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Writes the totals row for one week, followed by a blank spacer row. Only the ordered sum,
    ''' under the ordered quantity column, and a positive residual sum, under the residual column,
    ''' are filled in. The week number goes into the product column as a label. Exceptions are
    ''' logged and swallowed, so a failed totals row does not stop the listing.
    ''' </summary>
    Private Sub PDF_Body_Dati_TotSettimana(ByRef DBData As OdbcConnection, ByRef Table As ITable, ByVal Settimana As String, ByVal QuantitaInOrdineSet As Decimal, ByVal QuantitaResiduaSet As Decimal)


        Try

            Dim StyleRiga As New Text.Style(New Font("Arial", 8), Brushes.Black)
            Dim StyleBlueRiga As New Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim CellT As ICell
            Dim RowT As IRow
            Dim Text As IText

            ' Riga totale settimana
            RowT = Table.AddRow()
            CellT = RowT.AddCell()
            ' Widths repeat the order rows: 4, 4, 6, 8, 23, 3, 7, 7, 7, 5, 7, 7, 10 and 2. This
            ' keeps each total under its column, and the cells have no borders, so the row stands
            ' apart from the boxed orders.
            CellT.Width = New RelativeWidth(4)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.AddContent("")

            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(4)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.AddContent("")

            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(6)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.AddContent("")

            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(8)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center

            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(23)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleBlueRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            If Language.ContainsKey("totsett") Then
                ' The translated label is joined to the week with no separator, while the fallback
                ' ends with a space. A 'totsett' entry needs its own trailing space to read like
                ' the fallback.
                Text.AddContent(Language.Item("totsett") & Settimana)
            Else
                Text.AddContent("Totale settimana " & Settimana)
            End If
            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(3)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(7)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleBlueRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            ' Uses plain "N", like the order rows, so this total has the culture's default number
            ' of decimals rather than NumeroDecimali.
            Text.AddContent(QuantitaInOrdineSet.ToString("N"))
            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(7)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(7)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(5)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(7)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(7)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = StyleBlueRiga
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            ' A zero or negative weekly residual, such as -20 from a fully over-delivered week,
            ' leaves the cell blank.
            If QuantitaResiduaSet > 0 Then
                Text.AddContent(QuantitaResiduaSet.ToString("N" & NumeroDecimali))
            End If

            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(10)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(2)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top

            Dim CellaFont As New Text.Style(New Font("Arial", 6), Brushes.Black)
            ' Spacer row split 45 + 53 + 2 with no borders. The 6-point newline gives it its
            ' height and separates one week's totals from the next week's first order.
            RowT = Table.AddRow()
            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(45)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = CellaFont
            Text.AddContent(System.Environment.NewLine)
            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(53)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top
            Text = CellT.AddText
            Text.Style = CellaFont
            CellT = RowT.AddCell()
            CellT.Width = New RelativeWidth(2)
            CellT.Paddings.Vertical = 1
            CellT.Paddings.Horizontal = 1
            CellT.Alignment.Vertical = Alignment.Top

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try

    End Sub

End Class
