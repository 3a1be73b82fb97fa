' Builds a landscape A4 PDF that lists the open production orders of one production line, one
' table row per order, and returns the path of the written file. StampaReportPDF opens the company
' and system ODBC connections, builds the file path and hands both connections to VELVORO_PDF.
' VELVORO_PDF adds the shared page header, then the footer, then the data container, and publishes
' the file only after all content is built. VELVORO_PDF_Stampa nests the order table inside a
' full-width cell, and fills it through VELVORO_PDF_Stampa_Header and then
' VELVORO_PDF_Stampa_Dati. The data step queries the orders, optionally limited by week and year,
' and formats the quantity columns with the decimal count read in the constructor.
Imports System.Data.Odbc
Imports Siberix
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Report.Barcode
Imports Siberix.Graphics

''' <summary>
''' Holds the login, the settings dictionaries and the decimal count between construction and any
''' number of StampaReportPDF calls; each call opens and closes its own connections.
''' </summary>
Public Class VELVORO_ReportLineaProduzione
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    Private Language As Generic.Dictionary(Of String, String)
    Private ListaParametri As Generic.Dictionary(Of String, String)
    Private ListaFunzioni As Generic.Dictionary(Of String, String)
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniDistintaBase As PWKernel.FunzioniDistintaBase
    ''' <summary>
    ''' Decimal places for the programmed, produced, scrap, deposited and residual columns, turned
    ''' into an "N&lt;n&gt;" format string in VELVORO_PDF_Stampa_Dati.
    ''' </summary>
    Private NumeroDecimali As Integer

    ''' <summary>
    ''' Needs non-Nothing dictionaries, because ContainsKey is called on both without a check.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, _
                   ByVal ListaParametriValue As Generic.Dictionary(Of String, String), _
                   ByVal ListaFunzioniValue As Generic.Dictionary(Of String, String), _
                   ByVal IndirizzoDictionary As String)
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Login)
        Me.ListaParametri = ListaParametriValue
        Me.ListaFunzioni = ListaFunzioniValue
        ' Defaults to 0, so the quantity columns print whole numbers ("N0") unless a setting says
        ' otherwise.
        NumeroDecimali = 0
        ' A blank or whitespace-only value keeps the previous count. A non-numeric value makes
        ' Integer.Parse throw, and the constructor fails.
        If ListaParametri.ContainsKey("NUMERODECIMALI") Then
            If Trim(ListaParametri("NUMERODECIMALI")) <> "" Then
                NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If
        End If
        ' Read after ListaParametri, so a non-blank NUMERODECIMALI in ListaFunzioni wins. For
        ' example, 2 in the parameters and 3 in the functions gives 3.
        If ListaFunzioni.ContainsKey("NUMERODECIMALI") Then
            If Trim(ListaFunzioni("NUMERODECIMALI")) <> "" Then
                NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If
        End If
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Me.Login)
        FunzioniDistintaBase = New PWKernel.FunzioniDistintaBase(Me.Login)
        ' Labels are loaded for the fixed language code "it" from the dictionary at
        ' IndirizzoDictionary.
        Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
    End Sub

    ''' <summary>
    ''' Returns the full PDF path on success, or Nothing after the error has been logged. Week and
    ''' year are passed as text and are used as a filter only when both are non-blank.
    ''' </summary>
    Public Function StampaReportPDF(ByVal LineaProduzione As String,
                                    ByVal FiltraSettimana As String,
                                    ByVal FiltraAnno As String) As String
        Dim DBData As New OdbcConnection
        Dim DBSys As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            ' The file name depends only on the line code, so a second report for the same line is
            ' written to the same path.
            Dim IndirizzoFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Cartella_GENERIC, "GENERIC", "", "", 0, "") _
            & "ReportLineaProduzione_" & LineaProduzione & ".pdf"
            ' Errors inside VELVORO_PDF are logged there and passed on, so Nothing comes back
            ' when opening a connection, building the path or writing the file fails.
            VELVORO_PDF(DBData, DBSys, IndirizzoFile, LineaProduzione, FiltraSettimana, FiltraAnno)
            ' Closing here and checking the state in Finally means each connection is closed
            ' exactly once on success, and still closed when an exception skips this part.
            DBSys.Close()
            DBData.Close()
            Return IndirizzoFile
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            ' Finally also runs after the Return statements, so connections opened before a
            ' failure are released either way.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function
#Region "Procedure pubbliche"

    ''' <summary>
    ''' Crea e salva il PDF in IndirizzoFile
    ''' </summary>
    ''' <param name="DBData">Database aziendale</param>
    ''' <param name="DBSys">Database principale</param>
    ''' <param name="IndirizzoFile">Indirizzo del file PDF da generare.</param>
    Private Sub VELVORO_PDF(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal IndirizzoFile As String,
                         ByVal LineaProduzione As String,
                         ByVal FiltraSettimana As String,
                         ByVal FiltraAnno As String)
        ' Builds the whole document in memory. Nothing reaches disk until Publish, so a failure in
        ' any step before it leaves no new file.
        Try
            Dim Report As New Report
            Dim Section As ISection = Report.AddSection()
            Section.PageSize = PageSizes.A4
            Section.PageOrientation = PageOrientation.Landscape

            'Intestazione
            Dim TitoloReport As String = LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", LineaProduzione, "CODICE", "DESCRIZIONE") & ""
            ' The shared header builder gets both connections, the label "Linea produzione:" and
            ' the title, which is the line code, " - ", and the DESCRIZIONE of the an_prz_linee
            ' row whose CODICE matches. Appending "" turns a Nothing lookup into an empty
            ' description.
            Dim Report_Base As New PWKernel.Report(Login)
            Report_Base.VelvoroMibevio_Header_O(DBData, DBSys, Section, "Linea produzione:", TitoloReport)
            ' The footer is attached to the same section as the header. Errors in it are logged
            ' and not passed on, so a report without a footer can still be published.
            VELVORO_PDF_Footer(Section, LineaProduzione)

            'Dati
            Dim Container As IContainer = Section.AddContainer("ContainerDati")
            VELVORO_PDF_Stampa(DBData, Container, LineaProduzione, FiltraSettimana, FiltraAnno)

            ' Writes the PDF to IndirizzoFile. Any exception from the data step has already been
            ' logged and rethrown, so this line is not reached in that case.
            Report.Publish(IndirizzoFile, FileFormat.PDF)
        Catch ex As Exception
            ' Logged, then rethrown so that StampaReportPDF logs it again and returns Nothing.
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds a repeating 15-unit footer with a fixed legal text, the line code and the print time,
    ''' and sets the section's page numbering.
    ''' </summary>
    Private Sub VELVORO_PDF_Footer(ByRef Section As ISection, ByVal LineaProduzione As String)
        Try
            Dim StileFooter As New Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim Footer As IFooter = Section.AddFooter()
            ' Repeat makes the same footer appear on every page of the section, not only the
            ' first.
            Footer.Repeat = True
            Footer.Height = 15

            Dim DescrizioneFooter As IText = Footer.AddText(20, -2.5)
            DescrizioneFooter.Style = StileFooter
            DescrizioneFooter.Alignment = TextAlignment.Left
            ' Date.Now is read when the report is built, so every page shows the same print date
            ' and time.
            DescrizioneFooter.AddContent("VELVORO E TRADE S.r.l. a unico socio Linea produzione " & LineaProduzione & " -  " &
                                         "Riservato e confidenziale -  " &
                                         "Stampa del " & Date.Now.ToString("dd/MM/yyyy") & " " &
                                         "Ora: " & Date.Now.ToString("HH:mm"))

            Dim NumeroPagina As New PageNumbering
            ' {0} and {1} are filled by the report library with the current page and the total
            ' page count.
            NumeroPagina.Template = "Pagina {0} di {1}"
            NumeroPagina.Style = StileFooter
            NumeroPagina.OffsetY = 10
            NumeroPagina.Continue = False
            NumeroPagina.SkipFirst = False
            Section.PageNumbering = NumeroPagina

        Catch ex As Exception
            ' Unlike the other methods, this logs under the current user rather than "PWNET", and
            ' it swallows the error.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the layout that holds the order table. The order table sits in a single full-width
    ''' cell of an outer table so that the outer spacings frame it.
    ''' </summary>
    Private Sub VELVORO_PDF_Stampa(ByRef DBData As OdbcConnection, ByRef Container As IContainer, ByVal LineaProduzione As String,
                                ByVal FiltraSettimana As String,
                                ByVal FiltraAnno As String)
        Try
            'Stile delle celle:
            Dim StileHeader As New Text.Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim StileRighe As New Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

            'Riempimento intestazione:
            'Aggiungo la tabella principale alla quale applico le regole di navigazione
            'E appendo gli ordini della linea di produzione:
            Dim TablePrincipale As ITable = Container.AddTable()
            ' Spacings of 20 vertically and 15 horizontally on the outer table set the gap around
            ' the only cell.
            TablePrincipale.Spacings.Vertical = 20
            TablePrincipale.Spacings.Horizontal = 15

            'Spesso può essere utile creare una riga vuota per posizionare
            'il contenuto secondo le colonne.
            Dim RigaPrincipale As IRow = TablePrincipale.AddRow()

            Dim CellaPrincipale As ICell = RigaPrincipale.AddCell()
            ' RelativeWidth(100) on the only cell makes the inner order table span the whole
            ' printable width.
            CellaPrincipale.Width = New RelativeWidth(100)

            Dim TablePrincipaleDatiProdotti As ITable = CellaPrincipale.AddTable()

            'Sulla tabella di Header si aggiunge il template che verrà
            'ripetuto per ogni pagina che contiene la tabella. Questo template
            'definisce il divider ha un altezza di 15mm:
            TablePrincipaleDatiProdotti.Borders.Bottom = New Border(Pens.Black)
            ' The divider is the table's own object, so its height, cells and text set here belong
            ' to the order table, not to the outer one.
            Dim Divider As IDivider = TablePrincipaleDatiProdotti.Divider
            Divider.Height = New FixedHeight(15)
            ' Inner is set so that the divider also applies at page breaks within the table.
            Divider.Inner = True

            'Aggiungo una cella che riempirà per tutta la larghezza l'altezza di 15mm dell'header, e la bordo:
            Dim CellaDivider As ICell = Divider.AddCell()
            ' A full border together with bottom alignment puts the "continues" notice at the
            ' lower edge of the boxed 15-unit strip.
            CellaDivider.Borders.All = New Border(Pens.Black)
            CellaDivider.Alignment.Vertical = Alignment.Bottom

            'Aggiungo un testo al suo interno che verrà stampato in tutte le pagine della tabella
            Dim TextDivider As IText = CellaDivider.AddText()
            TextDivider.Style = StileRighe
            TextDivider.Alignment = TextAlignment.Center
            TextDivider.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            'Intestazione:
            VELVORO_PDF_Stampa_Header(TablePrincipaleDatiProdotti)

            'Dati:
            VELVORO_PDF_Stampa_Dati(DBData, TablePrincipaleDatiProdotti, LineaProduzione, FiltraSettimana, FiltraAnno)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the column-title row as one header cell that holds a nested one-row table of 12 grey
    ''' cells. Errors are logged and swallowed, so the data rows still print without titles.
    ''' </summary>
    Private Sub VELVORO_PDF_Stampa_Header(ByRef TablePrincipale As ITable)
        Try
            Dim StileHeader As New Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim SolidColorBrushGrey As New SolidColorBrush(New Siberix.Graphics.Color(226, 226, 226))

            'Aggiungo a causa del Head() sul Divider il fatto che un header può comporsi di più tabelle:
            TablePrincipale.Header.Repeat = True
            ' Repeat is set just above, so the whole nested title table is printed again at the
            ' top of each page the order table spans.
            Dim CellaPrincipale As ICell = TablePrincipale.Header.AddCell()
            Dim TableAnno As ITable = CellaPrincipale.AddTable()
            Dim RigaAnno As IRow = TableAnno.AddRow()

            ' Each cell draws only its top and left borders, so neighbouring cells share one line.
            ' Only the last cell adds a right border to close the row.
            Dim CellaAnno As ICell = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            ' The relative widths of the 12 title cells add up to 100
            ' (4+4+6+8+25+10+7+7+5+7+7+10), so each one reads as a share of the row.
            CellaAnno.Width = New RelativeWidth(4)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            Dim TextAnno As IText = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("Anno")

            ' The same cell variable is reused for each column. Only the width and the caption
            ' change from one block to the next.
            CellaAnno = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            CellaAnno.Width = New RelativeWidth(4)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            TextAnno = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("Set.")

            CellaAnno = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            CellaAnno.Width = New RelativeWidth(6)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            TextAnno = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("N. Ord.")

            CellaAnno = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            CellaAnno.Width = New RelativeWidth(8)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            TextAnno = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("Consegna")

            CellaAnno = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            CellaAnno.Width = New RelativeWidth(25)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            TextAnno = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("Prodotto")

            CellaAnno = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            CellaAnno.Width = New RelativeWidth(10)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            TextAnno = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("Quantità")

            CellaAnno = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            CellaAnno.Width = New RelativeWidth(7)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            TextAnno = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("Programmata")

            CellaAnno = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            CellaAnno.Width = New RelativeWidth(7)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            TextAnno = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("Prodotta")

            CellaAnno = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            CellaAnno.Width = New RelativeWidth(5)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            TextAnno = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("Scarti")

            CellaAnno = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            CellaAnno.Width = New RelativeWidth(7)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            TextAnno = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("Versata")

            CellaAnno = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            CellaAnno.Width = New RelativeWidth(7)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            TextAnno = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("Residua")

            ' Last title cell, width 10, placed above the empty note cell of each data row.
            CellaAnno = RigaAnno.AddCell()
            CellaAnno.Background.Brush = SolidColorBrushGrey
            CellaAnno.Width = New RelativeWidth(10)
            CellaAnno.Paddings.Vertical = 1
            CellaAnno.Paddings.Horizontal = 1
            CellaAnno.Alignment.Vertical = Alignment.Middle
            CellaAnno.Borders.Top = New Border(Pens.Black)
            CellaAnno.Borders.Left = New Border(Pens.Black)
            ' Right border only here, closing the frame that the top and left borders of the
            ' earlier cells leave open.
            CellaAnno.Borders.Right = New Border(Pens.Black)
            TextAnno = CellaAnno.AddText()
            TextAnno.Alignment.Horizontal = Alignment.Center
            TextAnno.Style = StileHeader
            TextAnno.AddContent("Nota")
        Catch ex As Exception
            ' Swallowed without rethrow, so the caller goes on to add the data rows.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the open orders of the line and adds one row per order. Each row's cells and widths
    ''' must stay in the same order as the header built in VELVORO_PDF_Stampa_Header.
    ''' </summary>
    Private Sub VELVORO_PDF_Stampa_Dati(ByRef DBData As OdbcConnection, ByRef Table As ITable, ByVal LineaProduzione As String,
                                     ByVal FiltraSettimana As String,
                                     ByVal FiltraAnno As String)
        Try
            ' ColorGrey and ColorOrange are created here, but no cell below sets a background from
            ' them.
            Dim ColorGrey As New SolidColorBrush(Siberix.Graphics.Colors.LightGray)
            Dim ColorOrange As New SolidColorBrush(Siberix.Graphics.Colors.Bisque)
            Dim StileNormale As New Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

            'Query che estrae i dati del report
            Dim sSQL As String = "SELECT * FROM dt_ordprz WHERE STATO=''"
            ' ODBC placeholders are positional: the values are matched to the ? marks in the order
            ' they are added, and the names given to AddWithValue play no part.
            sSQL += " AND LINEAPRODUZIONE=?"
            sSQL += " AND STATOORDINE<>'F'"
            ' The filter is added only when both week and year are non-blank, so giving just one
            ' of them lists every open order of the line. With week 10 and year Y, it keeps rows
            ' of year Y up to week 10 and every row of any year before Y.
            If Trim(FiltraSettimana) <> "" And Trim(FiltraAnno) <> "" Then
                sSQL += " AND ((SETTIMANA<=? AND ANNO=?) OR ANNO<?)"
            End If
            ' Rows come out by year, week, requested delivery date and order number, which is also
            ' the order they are printed in.
            sSQL += " ORDER BY ANNO,SETTIMANA,DATACONSEGNARICHIESTA,NUMEROORDINE ASC"

            Dim DTOrd As New OdbcDataAdapter(sSQL, DBData)
            ' Appending "" makes a Nothing line code an empty string before it becomes the first
            ' positional parameter.
            DTOrd.SelectCommand.Parameters.AddWithValue("LINEAPRODUZIONE", LineaProduzione & "")
            ' Must test exactly the same condition as the SQL branch above, so that three values
            ' are added exactly when the three extra ? marks are present.
            If Trim(FiltraSettimana) <> "" And Trim(FiltraAnno) <> "" Then
                ' These values are parsed only when both filters are filled in. A non-numeric week
                ' or year throws here. The error is logged and passed on, so no PDF is
                ' published.
                DTOrd.SelectCommand.Parameters.AddWithValue("SETTIMANA", Integer.Parse(FiltraSettimana))
                ' ANNO and ANNOPRECEDENTE both get the same parsed year, one for "ANNO=?" and one
                ' for "ANNO<?". The week value was added just before, in the position of the first
                ' extra placeholder.
                DTOrd.SelectCommand.Parameters.AddWithValue("ANNO", Integer.Parse(FiltraAnno))
                DTOrd.SelectCommand.Parameters.AddWithValue("ANNOPRECEDENTE", Integer.Parse(FiltraAnno))
            End If
            Dim DSOrd As New DataTable
            ' Fill opens nothing new and uses the already-open DBData. An empty result gives a
            ' table with the title row and no order rows.
            DTOrd.Fill(DSOrd)

            'Ciclo sulle righe
            For Each row In DSOrd.Rows

                ' Each order gets 13 cells whose relative widths add up to 100
                ' (4+4+6+8+25+3+7+7+7+5+7+7+10).
                Dim RigaProdotto As IRow = Table.AddRow()
                Dim Cella As ICell = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(4)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                Dim CellaText As IText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Center
                CellaText.AddContent(row("ANNO").ToString)

                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(4)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                CellaText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Center
                CellaText.AddContent(row("SETTIMANA").ToString)

                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(6)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                CellaText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Center
                CellaText.AddContent(row("NUMEROORDINE").ToString)

                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(8)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                CellaText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Center
                ' The delivery cell is left empty unless Utility.IsDate accepts the value. When it
                ' is accepted, it is read as an eight-digit yyyyMMdd value and printed as
                ' dd/MM/yyyy.
                If Utility.IsDate(row("DATACONSEGNARICHIESTA")) = True Then
                    CellaText.AddContent(Date.ParseExact(row("DATACONSEGNARICHIESTA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                End If

                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(25)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                CellaText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Left
                ' Code and description share one left-aligned cell, which is also the widest
                ' column (25), joined by " - ".
                CellaText.AddContent((row("CODICEPRODOTTO") & " - " & row("DESCPROD")).ToString)

                ' The unit of measure gets a narrow width-3 cell of its own, placed just before
                ' the ordered quantity.
                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(3)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                CellaText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Center
                CellaText.AddContent((row("UM") & "").ToString)

                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(7)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                CellaText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Right
                ' The ordered quantity uses plain "N", so its decimals follow the current culture
                ' rather than NumeroDecimali. A value that does not parse throws, which stops the
                ' loop at this row, and the PDF is not published.
                CellaText.AddContent(Decimal.Parse(row("QUANTITA") & "").ToString("N"))

                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(7)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                CellaText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Right
                ' Each of these quantity columns is converted from the column value to a string
                ' and parsed with the current culture. A value of zero leaves the cell empty. For
                ' example, 12.5 with NumeroDecimali 2 prints as 12.50 in the culture's separators,
                ' while 0 prints nothing.
                If Decimal.Parse(row("QUANTITAPROGRAMMATA")) <> 0 Then
                    CellaText.AddContent(Decimal.Parse(row("QUANTITAPROGRAMMATA")).ToString("N" & NumeroDecimali))
                End If

                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(7)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                CellaText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Right
                ' Same rule as the programmed quantity: the produced quantity prints only when it
                ' is non-zero, using NumeroDecimali places.
                If Decimal.Parse(row("QUANTITAPRODOTTA")) <> 0 Then
                    CellaText.AddContent(Decimal.Parse(row("QUANTITAPRODOTTA")).ToString("N" & NumeroDecimali))
                End If

                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(5)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                CellaText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Right
                ' Scrap follows the same rule. A row with no scrap shows a blank box, not 0.
                If Decimal.Parse(row("QUANTITASCARTI")) <> 0 Then
                    CellaText.AddContent(Decimal.Parse(row("QUANTITASCARTI")).ToString("N" & NumeroDecimali))
                End If

                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(7)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                CellaText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Right
                ' The deposited quantity is also the amount subtracted in the residual column that
                ' follows.
                If Decimal.Parse(row("QUANTITAVERSATA")) <> 0 Then
                    CellaText.AddContent(Decimal.Parse(row("QUANTITAVERSATA")).ToString("N" & NumeroDecimali))
                End If

                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(7)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                CellaText = Cella.AddText()
                CellaText.Style = StileNormale
                CellaText.Alignment.Horizontal = Alignment.Right
                ' The SQL already drops STATOORDINE 'F'. This check trims the value before
                ' comparing it, and prints the residual only when the trimmed status is not F.
                If (row("STATOORDINE") & "").trim <> "F" Then
                    ' The residual is the ordered quantity minus the deposited quantity, worked
                    ' out on the column values before parsing. For example, 100 and 40 give 60,
                    ' shown as "60" when NumeroDecimali is 0. Depositing more than was ordered,
                    ' such as 100 and 120, prints -20.
                    CellaText.AddContent((Decimal.Parse(row("QUANTITA") - row("QUANTITAVERSATA"))).ToString("N" & NumeroDecimali))
                End If

                ' The note cell gets borders but no text, so every row ends in an empty framed box
                ' under the "Nota" title.
                Cella = RigaProdotto.AddCell()
                Cella.Width = New RelativeWidth(10) 'Note
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Middle
                Cella.Borders.Top = New Border(Pens.Black)
                Cella.Borders.Left = New Border(Pens.Black)
                Cella.Borders.Right = New Border(Pens.Black)
            Next
        Catch ex As Exception
            ' Logged and rethrown, so VELVORO_PDF skips Publish and StampaReportPDF returns
            ' Nothing.
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub
#End Region

End Class
