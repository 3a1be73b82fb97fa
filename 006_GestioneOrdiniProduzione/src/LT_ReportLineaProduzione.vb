' Builds a landscape A4 PDF that lists the production orders of one production line, grouped by
' year and week, with a total row after each week, and returns the path of the written file.
' StampaReportPDF opens an ODBC connection from the login data and passes it down through PDF. PDF
' creates the report section and calls PDF_Header, PDF_Footer and PDF_Body. PDF_Body lays out the
' print table, fills its column titles through PDF_Body_Header and its order rows through
' PDF_Body_Dati, which calls PDF_Body_Dati_TotSettimana whenever a week ends. Besides the login
' and utility objects, the layout reads the decimal count and the label dictionary set in the
' constructor. Errors on the data path are logged and rethrown up to StampaReportPDF, while the
' header, footer, title and week-total methods log and continue, so the file can still be
' published without those parts.
Imports TelnoVan
Imports System.Globalization
Public Class LT_ReportLineaProduzione
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Loaded once in the constructor. The header looks up three labels here and falls back to
    ''' fixed Italian text when a key is missing.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    Dim ListaParametri As Dictionary(Of String, String)
    Dim ListaFunzioni As Dictionary(Of String, String)
    Dim FunzioniProdotti As PWKernel.FunzioniProdotti
    Dim FunzioniDistintaBase As PWKernel.FunzioniDistintaBase
    ''' <summary>
    ''' Number of decimals used by the "N" formats of the Programmata, Prodotta, Scarti, Versata and
    ''' Residua figures and of the residual week total. The ordered quantity and its week total use
    ''' plain "N", which takes the current culture's default number of decimals.
    ''' </summary>
    Dim NumeroDecimali As Integer
    ''' <summary>
    ''' Stores the login and the two option dictionaries and creates the helpers. Every layout
    ''' method logs through Utility and the header reads Language, so both must be set before a
    ''' report is made. IndirizzoDictionary is handed to GetDictionary as it stands.
    ''' </summary>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ListaParametriValue As Dictionary(Of String, String), ListaFunzioniValue As Dictionary(Of String, String), IndirizzoDictionary As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        ListaParametri = ListaParametriValue
        ListaFunzioni = ListaFunzioniValue
        NumeroDecimali = 0
        ' Starts from 0 and is first taken from the parameters. An entry that is blank after
        ' trimming is ignored, but a non-numeric one makes Integer.Parse throw out of the
        ' constructor.
        If ListaParametri.ContainsKey("NUMERODECIMALI") = True AndAlso (ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then NumeroDecimali = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
        ' The functions dictionary is read second, so its value wins: parameters "2" and functions
        ' "3" give 3 decimals. With neither key present the value stays 0, so "N0" prints 1234.4
        ' as 1,234 in an English culture.
        If ListaFunzioni.ContainsKey("NUMERODECIMALI") = True AndAlso (ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then NumeroDecimali = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDistintaBase = New PWKernel.FunzioniDistintaBase(Login)
        ' The language code is fixed to "it" here, whatever the user's settings.
        Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
    End Sub
    ''' <summary>
    ''' Entry point. Returns the full path of the published PDF for the given line, or Nothing on
    ''' failure. The week and year texts filter the orders only when both are non-blank; the period
    ''' rule is applied in PDF_Body_Dati.
    ''' </summary>
    Public Function StampaReportPDF(LineaProduzione As String, FiltraSettimana As String, FiltraAnno As String) As String
        Dim DBData As New Odbc.OdbcConnection
        Try
            ' The connection string comes from the login structure. The same open connection is
            ' used by the header for the line description and by the data query, so it has to stay
            ' open until PDF returns.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'Determino il percorso e il nome del file che andrò a creare
            Dim IndirizzoFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathGenerico, "GENERIC", "", "", 0, "") & "ReportLineaProduzione_" & LineaProduzione & ".pdf"
            ' Errors inside PDF are logged there and rethrown, so Nothing is returned when opening
            ' the connection, building the path or producing the report fails.
            PDF(DBData, IndirizzoFile, LineaProduzione, FiltraSettimana, FiltraAnno)
            'Chiudo la connessione
            DBData.Close()
            ' The file name depends only on the line code, so a later call for the same line
            ' targets the same path whatever week or year filter is given.
            Return (IndirizzoFile)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return (Nothing)
        Finally
            ' Runs on both paths. After success the connection is already closed and the check
            ' avoids a second Close; after a failure it closes the connection opened before the
            ' error.
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the whole report in memory and writes the file only at the final Publish call, so an
    ''' exception from PDF_Body means this call writes no file. The connection is taken ByRef but
    ''' never reassigned.
    ''' </summary>
    Private Sub PDF(ByRef DBData As Odbc.OdbcConnection, IndirizzoFile As String, LineaProduzione As String, FiltraSettimana As String, FiltraAnno As String)
        Try
            Dim Report As New Siberix.Report.Report
            ' A single section holds the header, the footer and the data container. Page size and
            ' orientation are set on it before anything is added.
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Landscape
            ' Header and footer are set up before the body is filled. Both catch their own errors
            ' without rethrowing, so the body still runs if the logo, the line lookup or the page
            ' numbering fails.
            PDF_Header(DBData, Section, LineaProduzione)
            PDF_Footer(Section, LineaProduzione)
            ' Named container that receives the outer table built by PDF_Body.
            Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            PDF_Body(DBData, Container, LineaProduzione, FiltraSettimana, FiltraAnno)
            ' Writes the finished report in PDF format to the path chosen by StampaReportPDF.
            Report.Publish(IndirizzoFile, Siberix.Report.FileFormat.PDF)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' After logging, the exception is passed up to StampaReportPDF, which logs it again
            ' and returns Nothing. An error raised in PDF_Body_Dati is therefore logged once at
            ' each level it passes through.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Adds a repeating footer with one left-aligned line of fixed text, the line code and the
    ''' print time. It also attaches the page numbering to the section.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, LineaProduzione As String)
        Try
            Dim Font As New Siberix.Graphics.Font("Arial", 8)
            Dim Style As New Siberix.Report.Text.Style(Font, Siberix.Graphics.Brushes.Black)
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            Footer.Repeat = True
            Footer.Height = 15

            Dim ContactsTexT As Siberix.Report.Text.IText = Footer.AddText(20, -2.5)
            ContactsTexT.Style = Style
            ContactsTexT.Alignment = Siberix.Report.TextAlignment.Left
            ' Date and time are read from the local clock once, when the footer is built, so every
            ' page carries the same print moment.
            ContactsTexT.AddContent("A.B. S.r.l. Linea produzione " & LineaProduzione & " -  Riservato e confidenziale -  Stampa del " & DateTime.Now.ToString("dd/MM/yyyy") & " Ora: " & DateTime.Now.ToString("HH:mm"))

            ' The numbering template is attached to the section rather than to the footer. It uses
            ' the same 8-point style as the footer text.
            Dim NumerazionePagine As New Siberix.Report.Section.PageNumbering
            NumerazionePagine.Template = "Pagina {0} di {1}"
            NumerazionePagine.Style = Style
            NumerazionePagine.OffsetY = 10
            NumerazionePagine.Continue = False
            NumerazionePagine.SkipFirst = False
            Section.PageNumbering = NumerazionePagine
        Catch ex As Exception
            ' Logged under the user name from the login rather than the fixed "PWNET" tag used
            ' elsewhere. The error is not rethrown, so a footer failure does not stop the report.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a 50-high repeating header: an optional logo on the left, the line code and
    ''' description in 16-point bold italic, and two small blocks of fixed details at x 630 and x
    ''' 750. The open connection is used only to look up the line description.
    ''' </summary>
    Private Sub PDF_Header(ByRef DBData As Odbc.OdbcConnection, ByRef Section As Siberix.Report.Section.ISection, LineaProduzione As String)
        Try
            Dim Font As New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold)
            Dim Style1 As New Siberix.Report.Text.Style(Font, Siberix.Graphics.Brushes.Black)
            Style1.Font.Italic = True
            Dim Style2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Section.IHeader
            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 50

            ' The logo is looked up by a fixed file name in the generic images path. When the file
            ' is absent the header has no image and the texts keep their fixed positions.
            Dim PathImmagine As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathImmaginiGeneriche, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If System.IO.File.Exists(PathImmagine) = True Then
                Dim LogoPWT As New Siberix.Graphics.Image(PathImmagine)
                Dim Logo As Siberix.Report.IImage = Header.AddImage(LogoPWT, 10, 10)
                ' The logo box starts at x 10 and is 100 wide, so it ends at x 110, just left of
                ' the title text placed at x 120.
                Logo.Width = New Siberix.Report.FixedWidth(100)
                Logo.Height = New Siberix.Report.FixedHeight(35)
            End If
            Dim Text As Siberix.Report.Text.IText
            Text = Header.AddText(120, 20)
            Text.Style = Style1
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Dim DescrizioneLinea As String
            ' Appending "" turns a Nothing result into an empty string, so an unknown line code
            ' prints as the code followed by " - " instead of failing.
            DescrizioneLinea = LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", LineaProduzione, "CODICE", "DESCRIZIONE") & ""
            ' The combined text is cut to 25 characters plus "..". A 3-character code, the
            ' 3-character separator and a 30-character description make 36 characters; the first
            ' 25 are printed, which is the code, the separator and the first 19 characters of the
            ' description.
            If DescrizioneLinea.Length > 25 Then
                Text.AddContent("Linea produzione: " & DescrizioneLinea.Substring(0, 25) & "..")
            Else
                Text.AddContent("Linea produzione: " & DescrizioneLinea)
            End If

            ' Fixed bold 6-point title at x 630, above the block of details that starts at y 22.
            Text = Header.AddText(630, 12)
            Text.Style = Style2
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("A.B.  S.r.l. ad unico socio")

            Text = Header.AddText(630, 22)
            Text.Style = Style3
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Dim InfoAzienda As String = ""
            ' Each label is taken from the language dictionary when its key exists, otherwise a
            ' fixed Italian default is used. The text after each label is fixed.
            If Language.ContainsKey("htpdoc_sedelegale") = True Then InfoAzienda = InfoAzienda & Language.Item("htpdoc_sedelegale") Else InfoAzienda = InfoAzienda & "Sede Legale"
            InfoAzienda = InfoAzienda & ": Via Esempio, 1  00000  Cittadina (XX)"
            InfoAzienda = InfoAzienda & Environment.NewLine
            If Language.ContainsKey("htpdoc_sedeoperativa") = True Then InfoAzienda = InfoAzienda & Language.Item("htpdoc_sedeoperativa") Else InfoAzienda = InfoAzienda & "Sede Operativa"
            InfoAzienda = InfoAzienda & ": Via Modello, 2  00000  Paesino (YY) "
            InfoAzienda = InfoAzienda & Environment.NewLine & "Tel. +39/00/0000000"
            InfoAzienda = InfoAzienda & Environment.NewLine
            If Language.ContainsKey("lt_ufamministrazione") = True Then InfoAzienda = InfoAzienda & Language.Item("lt_ufamministrazione") Else InfoAzienda = InfoAzienda & "Uff. Amministrazione"
            InfoAzienda = InfoAzienda & ": amministrazione@azienda.example"
            InfoAzienda = InfoAzienda & Environment.NewLine
            ' The block is one text with Environment.NewLine breaks, so its lines stack under one
            ' another without separate positions.
            Text.AddContent(InfoAzienda)

            ' Second small block at x 750 and y 28, to the right of the first one, holding fixed
            ' text only.
            Text = Header.AddText(750, 28)
            Text.Style = Style3
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Dim InfoAzienda2 As String = "Cap. soc. i.v. euro 10.000,00"
            InfoAzienda2 = InfoAzienda2 & Environment.NewLine & "R.E.A. nr. XX-000000"
            InfoAzienda2 = InfoAzienda2 & Environment.NewLine & "C.F. / P.IVA 00000000000"
            Text.AddContent(InfoAzienda2)
        Catch ex As Exception
            ' Logged under the user name and not rethrown. A failing lookup or image load leaves
            ' the header partly built, and the report continues.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Creates a one-row outer table whose single full-width cell holds the print table. Column
    ''' titles and order rows both go into that inner table.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByRef Container As Siberix.Report.IContainer, LineaProduzione As String, FiltraSettimana As String, FiltraAnno As String)
        Try
            Dim FontBold As New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold)
            Dim Style1 As New Siberix.Report.Text.Style(FontBold, Siberix.Graphics.Brushes.Black)
            Dim FontNormal As New Siberix.Graphics.Font("Arial", 8)
            Dim Style2 As New Siberix.Report.Text.Style(FontNormal, Siberix.Graphics.Brushes.Black)

            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable
            TablePrincipale.Spacings.Vertical = 10
            TablePrincipale.Spacings.Horizontal = 15

            Dim TableRow As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim TableCell As Siberix.Report.Table.ICell
            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(100)

            Dim TablePrint As Siberix.Report.Table.ITable = TableCell.AddTable

            TablePrint.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The divider is a single bordered cell, 15 high, holding the centred "continues on
            ' next page" notice in the normal 8-point style.
            Dim DividerA As Siberix.Report.Table.IDivider = TablePrint.Divider
            DividerA.Height = New Siberix.Report.FixedHeight(15)
            DividerA.Inner = True
            Dim CellA As Siberix.Report.Table.ICell = DividerA.AddCell
            CellA.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellA.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim TextA As Siberix.Report.Text.IText = CellA.AddText
            TextA.Style = Style2
            TextA.Alignment = Siberix.Report.TextAlignment.Center
            TextA.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
            ' Both calls work on TablePrint: the first fills its header, the second adds the order
            ' and total rows.
            PDF_Body_Header(TablePrint)
            PDF_Body_Dati(DBData, TablePrint, LineaProduzione, FiltraSettimana, FiltraAnno)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Rethrown so that a failing query or row stops PDF before Publish.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Adds one header cell to the table and puts a nested one-row table in it with twelve titled
    ''' columns. The relative widths 4, 4, 6, 8, 25, 10, 7, 7, 5, 7, 7 and 10 add up to 100, like
    ''' the thirteen cells of an order row, where the single 10-wide Quantità title covers the
    ''' 3-wide unit cell and the 7-wide quantity cell.
    ''' </summary>
    Private Sub PDF_Body_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim FontNormal As New Siberix.Graphics.Font("Arial", 8)
            Dim StyleText As New Siberix.Report.Text.Style(FontNormal, Siberix.Graphics.Brushes.Black)
            Dim ColorBackGround As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(128, 191, 231))

            TablePrincipale.Header.Repeat = True
            Dim Cella As Siberix.Report.Table.ICell
            Cella = TablePrincipale.Header.AddCell
            Dim TableIntestazione As Siberix.Report.Table.ITable = Cella.AddTable
            Dim Riga As Siberix.Report.Table.IRow = TableIntestazione.AddRow
            Dim CellaIntestazione As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            'Colonna Anno
            CellaIntestazione = Riga.AddCell
            ' Every title cell gets the same fill, padding of 1, top alignment and top and left
            ' borders. The left borders of neighbouring cells form the column separators.
            CellaIntestazione.Background.Brush = ColorBackGround
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(4)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("Anno")

            'Colonna Settimana
            CellaIntestazione = Riga.AddCell
            CellaIntestazione.Background.Brush = ColorBackGround
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(4)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("Set.")

            'Colonna Numero Ordine
            CellaIntestazione = Riga.AddCell
            CellaIntestazione.Background.Brush = ColorBackGround
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(6)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("N. Ord.")

            'Colonna Data Consegna
            CellaIntestazione = Riga.AddCell
            CellaIntestazione.Background.Brush = ColorBackGround
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(8)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("Consegna")

            'Colonna Prodotto
            CellaIntestazione = Riga.AddCell
            CellaIntestazione.Background.Brush = ColorBackGround
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(25)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("Prodotto")

            'Colonna UM e Quantità
            CellaIntestazione = Riga.AddCell
            CellaIntestazione.Background.Brush = ColorBackGround
            ' Width 10 equals the unit cell (3) plus the quantity cell (7) of the data rows, so
            ' this one title stands over both.
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(10)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("Quantità")

            'Colonna Quantità Programmata
            CellaIntestazione = Riga.AddCell
            CellaIntestazione.Background.Brush = ColorBackGround
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("Programmata")

            'Colonna Quantità Prodotta
            CellaIntestazione = Riga.AddCell
            CellaIntestazione.Background.Brush = ColorBackGround
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("Prodotta")

            'Colonna Quantità scarti
            CellaIntestazione = Riga.AddCell
            CellaIntestazione.Background.Brush = ColorBackGround
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(5)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("Scarti")

            'Colonna Quantità versata
            CellaIntestazione = Riga.AddCell
            CellaIntestazione.Background.Brush = ColorBackGround
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("Versata")

            'Colonna Residua
            CellaIntestazione = Riga.AddCell
            CellaIntestazione.Background.Brush = ColorBackGround
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("Residua")

            'Colonna Nota
            CellaIntestazione = Riga.AddCell
            CellaIntestazione.Background.Brush = ColorBackGround
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(10)
            CellaIntestazione.Paddings.Vertical = 1
            CellaIntestazione.Paddings.Horizontal = 1
            CellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Top
            CellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Only the last column adds a right border, which closes the title row on the right.
            CellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = CellaIntestazione.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleText
            Text.AddContent("Nota")
        Catch ex As Exception
            ' Not rethrown: a failure here leaves some titles missing, but the order rows are
            ' still printed.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Runs the order query for the line and writes one row per order in query order. It inserts a
    ''' week total row whenever the year or week changes, and one more after the last order.
    ''' Grouping works by comparing each row with the previous one, so it depends on the ORDER BY
    ''' below.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, LineaProduzione As String, FiltraSettimana As String, FiltraAnno As String)
        Try
            Dim ColorLightGray As New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.LightGray)
            Dim ColorBeige As New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.Bisque)

            Dim FontNormal As New Siberix.Graphics.Font("Arial", 8)
            Dim StyleText As New Siberix.Report.Text.Style(FontNormal, Siberix.Graphics.Brushes.Black)
            Dim TableRow As Siberix.Report.Table.IRow
            Dim TableCell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            'TOTALI DI SCAMBIO RIEPILOGO
            Dim SettimanaPrecedente As String = ""
            ' Year and week of the previous row, both kept as text. They are empty before the
            ' first row, which is how the loop knows there is no week to close yet.
            Dim AnnoPrecedente As String = ""
            ' Running sums for the current week, reset to 0 after each total row is written.
            Dim TotaleQuantitaInOrdineSettimana As Decimal = 0
            Dim TotaleQuantitaResiduaSettimana As Decimal = 0

            Dim ComandoSql As String
            ' Only rows of the requested line with an empty STATO are read.
            ComandoSql = "SELECT * FROM dt_ordprz WHERE STATO=''"
            ComandoSql = ComandoSql & " AND LINEAPRODUZIONE=?"
            'Escludo gli ordini completamente fatturati
            ComandoSql = ComandoSql & " AND STATOORDINE<>'F'"
            ' The period filter needs both texts to be non-blank; if either is blank, every
            ' qualifying order of the line is listed. Appending "" keeps a Nothing argument from
            ' failing at Trim.
            Dim FiltroPeriodo As Boolean = (FiltraSettimana & "").Trim <> "" And (FiltraAnno & "").Trim <> ""
            ' Example with week 12 and year Y: a row passes when it is in year Y with week up to
            ' 12, or in any earlier year. Weeks after 12 of year Y and all later years are left
            ' out.
            If FiltroPeriodo Then ComandoSql = ComandoSql & " AND ((SETTIMANA<=? AND ANNO=?) OR ANNO<?)"
            ' This ordering brings all rows of one year and week together, which the change check
            ' in the loop needs to write one total per week.
            ComandoSql = ComandoSql & " ORDER BY ANNO,SETTIMANA,DATACONSEGNARICHIESTA,NUMEROORDINE ASC"
            Dim CmdOrdini As New Odbc.OdbcDataAdapter(ComandoSql, DBData)
            ' ODBC binds the ? markers by position, not by the names given here. The values must
            ' therefore be added in marker order: line, week, year, then the year again for
            ' ANNO<?.
            CmdOrdini.SelectCommand.Parameters.AddWithValue("@LINEAPRODUZIONE", LineaProduzione & "")
            If FiltroPeriodo Then
                ' Integer.Parse throws on non-numeric week or year text. The exception is logged
                ' at the end of this method and rethrown, so no report is published.
                CmdOrdini.SelectCommand.Parameters.AddWithValue("@SETTIMANA", Integer.Parse(FiltraSettimana.Trim))
                ' The year is bound twice because the condition uses it in two separate markers.
                CmdOrdini.SelectCommand.Parameters.AddWithValue("@ANNO", Integer.Parse(FiltraAnno.Trim))
                CmdOrdini.SelectCommand.Parameters.AddWithValue("@ANNOPRECEDENTE", Integer.Parse(FiltraAnno.Trim))
            End If
            Dim Dataset As New DataTable
            ' Fill uses the connection opened by StampaReportPDF and loads every matching order
            ' into memory before any row is laid out.
            CmdOrdini.Fill(Dataset)
            ' With no rows, both the loop and the closing total are skipped, so the report
            ' contains only the column titles.
            For Each OdbcOrdine As Data.DataRow In Dataset.Rows
                ' Skipped for the first row, while the previous week is still empty.
                If (SettimanaPrecedente & "").Trim <> "" Then
                    ' A change in either week or year closes the previous group. For rows in week
                    ' 10, week 10 and week 11 of one year, the two week-10 rows are written, then
                    ' the week-10 total just before the week-11 row, and the week-11 total after
                    ' the loop.
                    If SettimanaPrecedente <> OdbcOrdine.Item("SETTIMANA") OrElse AnnoPrecedente <> (OdbcOrdine.Item("ANNO") & "") Then
                        'Visualizzo il totale della settimana
                        PDF_Body_Dati_TotSettimana(DBData, Table, SettimanaPrecedente, TotaleQuantitaInOrdineSettimana, TotaleQuantitaResiduaSettimana)
                        TotaleQuantitaInOrdineSettimana = 0
                        TotaleQuantitaResiduaSettimana = 0
                    End If
                End If
                ' Each order row has thirteen cells whose relative widths add up to 100. The week
                ' total row uses the same widths, so its figures fall under the same columns.
                TableRow = Table.AddRow
                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(4)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.AddContent(OdbcOrdine("ANNO").ToString)

                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(4)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.AddContent(OdbcOrdine("SETTIMANA").ToString)

                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(6)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.AddContent(OdbcOrdine("NUMEROORDINE").ToString)

                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(8)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                ' The requested delivery date is stored as yyyyMMdd text and reprinted as
                ' day/month/year. When Utility.IsDate returns False the cell stays empty instead
                ' of throwing.
                If Utility.IsDate(OdbcOrdine("DATACONSEGNARICHIESTA")) = True Then Text.AddContent(DateTime.ParseExact(OdbcOrdine("DATACONSEGNARICHIESTA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))

                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(25)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.AddContent((OdbcOrdine("CODICEPRODOTTO") & " - " & OdbcOrdine("DESCPROD") & "").ToString)

                TableCell = TableRow.AddCell
                ' Unit cell of width 3. Together with the next 7-wide cell it sits under the
                ' 10-wide Quantità title.
                TableCell.Width = New Siberix.Report.RelativeWidth(3)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.AddContent((OdbcOrdine("UM") & "").ToString)

                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(7)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                ' The ordered quantity is always printed, even when zero, with the current
                ' culture's default decimals of the "N" format.
                Text.AddContent(Decimal.Parse(OdbcOrdine("QUANTITA") & "").ToString("N"))
                ' The text is parsed with the current culture. A value that fails to parse ends
                ' the loop through the catch below, which rethrows it, so no report is published.
                TotaleQuantitaInOrdineSettimana = TotaleQuantitaInOrdineSettimana + Decimal.Parse(OdbcOrdine("QUANTITA") & "")

                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(7)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                ' In this column and the next three a zero value leaves the cell empty. Non-zero
                ' values use NumeroDecimali, for example 12.5 with 2 decimals prints as 12.50 in
                ' an English culture.
                If Decimal.Parse(OdbcOrdine("QUANTITAPROGRAMMATA")) <> 0 Then Text.AddContent(Decimal.Parse(OdbcOrdine("QUANTITAPROGRAMMATA")).ToString("N" & NumeroDecimali))

                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(7)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                If Decimal.Parse(OdbcOrdine("QUANTITAPRODOTTA")) <> 0 Then Text.AddContent(Decimal.Parse(OdbcOrdine("QUANTITAPRODOTTA")).ToString("N" & NumeroDecimali))

                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(5)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                If Decimal.Parse(OdbcOrdine("QUANTITASCARTI")) <> 0 Then Text.AddContent(Decimal.Parse(OdbcOrdine("QUANTITASCARTI")).ToString("N" & NumeroDecimali))

                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(7)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                If Decimal.Parse(OdbcOrdine("QUANTITAVERSATA")) <> 0 Then Text.AddContent(Decimal.Parse(OdbcOrdine("QUANTITAVERSATA")).ToString("N" & NumeroDecimali))

                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(7)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                ' The residual is ordered minus Versata quantity and stays 0 when the trimmed
                ' order state is 'F'. For example, QUANTITA 100 and QUANTITAVERSATA 40 give a
                ' residual of 60.
                Dim QuantitaResidua As Decimal = 0
                If (OdbcOrdine("STATOORDINE") & "").trim <> "F" Then
                    QuantitaResidua = Decimal.Parse(OdbcOrdine("QUANTITA") - OdbcOrdine("QUANTITAVERSATA"))
                End If
                ' Only a positive residual is printed. A negative one, such as 50 ordered and 70
                ' in Versata giving -20, leaves the cell empty.
                If QuantitaResidua > 0 Then Text.AddContent(QuantitaResidua.ToString("N" & NumeroDecimali))
                ' Every row's residual, negative ones included, goes into the week sum: rows with
                ' 60 and -20 give a week residual of 40.
                TotaleQuantitaResiduaSettimana = TotaleQuantitaResiduaSettimana + QuantitaResidua
                TableCell = TableRow.AddCell
                TableCell.Width = New Siberix.Report.RelativeWidth(10)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Text = TableCell.AddText
                Text.Style = StyleText
                ' The Nota cell gets no content. Its right border closes the row on the right.
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

                ' Saved after the row is written, so the next row compares its year and week with
                ' this one's.
                SettimanaPrecedente = OdbcOrdine("SETTIMANA")
                AnnoPrecedente = OdbcOrdine("ANNO") & ""
            Next
            'Visualizzo il totale della settimana per l'ultimo Elemento
            If (SettimanaPrecedente & "").Trim <> "" Then PDF_Body_Dati_TotSettimana(DBData, Table, SettimanaPrecedente, TotaleQuantitaInOrdineSettimana, TotaleQuantitaResiduaSettimana)

        Catch ex As Exception
            ' Logged and rethrown, so a failed query or an unparsable value stops the whole report
            ' rather than publishing a partial table.
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Appends one summary row with the same thirteen widths as an order row. Only three cells get
    ''' content: the label with the week number under Prodotto, the ordered-quantity sum under
    ''' Quantità and the residual sum under Residua. All other cells stay empty.
    ''' </summary>
    Private Sub PDF_Body_Dati_TotSettimana(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, Settimana As String, QuantitaInOrdineSet As Decimal, QuantitaResiduaSet As Decimal)
        Try
            Dim FontNormal As New Siberix.Graphics.Font("Arial", 8)
            Dim StyleText As New Siberix.Report.Text.Style(FontNormal, Siberix.Graphics.Brushes.Black)
            Dim FontBold As New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold)
            Dim StyleTextBold As New Siberix.Report.Text.Style(FontBold, Siberix.Graphics.Brushes.Black)
            Dim TableRow As Siberix.Report.Table.IRow
            Dim TableCell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            TableRow = Table.AddRow
            TableCell = TableRow.AddCell
            ' The first five cells have a top border but no left border, so the part up to the
            ' unit column reads as one open band holding the label.
            TableCell.Width = New Siberix.Report.RelativeWidth(4)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.AddContent("")

            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(4)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.AddContent("")

            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(6)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.AddContent("")

            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(8)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center

            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(25)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleTextBold
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' The label shows only the week, not the year. Splitting groups when the year changes
            ' is done by the caller.
            Text.AddContent("Totale settimana " & Settimana)

            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(3)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' From the unit column on, the left borders are drawn again, so the totals line up
            ' with the column separators of the order rows.
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center


            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(7)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleTextBold
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            ' The ordered total uses plain "N" like the per-row quantity, so it takes the current
            ' culture's default decimals rather than NumeroDecimali.
            Text.AddContent(QuantitaInOrdineSet.ToString("N"))

            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(7)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(7)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(5)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(7)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(7)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = TableCell.AddText
            Text.Style = StyleTextBold
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            ' Follows the per-row rule: a residual total of zero or below leaves the cell empty.
            ' Rows of 60 and -20 print 40; rows of 30 and -50 print nothing.
            If QuantitaResiduaSet > 0 Then Text.AddContent(QuantitaResiduaSet.ToString("N" & NumeroDecimali))

            TableCell = TableRow.AddCell
            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The empty Nota cell carries the right border that closes the total row.
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Catch ex As Exception
            ' Not rethrown: a failure leaves this total row incomplete, and PDF_Body_Dati goes on
            ' with the next order.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
End Class
