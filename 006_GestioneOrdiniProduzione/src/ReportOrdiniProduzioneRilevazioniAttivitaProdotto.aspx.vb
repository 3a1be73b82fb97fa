' Builds a landscape A4 PDF of production recordings with one section per valid day in a yyyyMMdd
' integer range, and returns the value Utility.CryptData makes from the published file path, or an
' empty string on failure. GeneraReportPDF opens one ODBC connection, shared by every helper. For
' each day it adds a repeating header and footer and calls GeneraReportPDF_Dati, which queries
' that day's rows, limited to the lines authorized in ListaFunzioni and to the caller's line or
' department filter. The sorted rows are walked with control breaks: a new department or line
' opens a line block, a new work center opens a plant block, and a new product or crew size closes
' a product row. Efficiencies come from GeneraReportPDF_Dati_CalcolaEfficenzaProdotto according to
' the company print mode. Rendering helpers log and swallow their own errors, while the data pass
' logs and rethrows, so the whole report is abandoned.
Imports System.Data.Odbc
Imports System.Globalization
Imports Siberix.Graphics
Imports Siberix.Report

''' <summary>
''' Holds one user's context for a report run: every helper is built from the same Login, so
''' lookups, paths and error logging all refer to that login and its DBAziendaString database.
''' </summary>
Public Class ReportRilevazioniProdRaggr

#Region "Dichiarazioni"
    ''' <summary>
    ''' Supplies the connection string, the company parameters read for MODALITASTAMPA, and the user
    ''' name passed to every LogRecord call.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper used for output paths, the day check, the line description lookup, error
    ''' logging and the CryptData step that produces the return value.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    Private Language As Generic.Dictionary(Of String, String)
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche

    Private ListaParametri As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Read only by GeneraReportPDF_Dati, for the LINEEAUTORIZZATETUTTE and LINEEAUTORIZZATE keys
    ''' that decide which production lines the query may return.
    ''' </summary>
    Private ListaFunzioni As Generic.Dictionary(Of String, String)
#End Region

#Region "New"
    ''' <summary>
    ''' The caller's dictionaries are kept as references, not copies, so entries the caller changes
    ''' before GeneraReportPDF runs are the ones the query sees.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Generic.Dictionary(Of String, String), ByVal ListaParametriValue As Generic.Dictionary(Of String, String), ByVal ListaFunzioniValue As Generic.Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

        ListaParametri = ListaParametriValue
        ListaFunzioni = ListaFunzioniValue
    End Sub
#End Region

    ''' <summary>Genera un report PDF ed ottiene il link per poterlo scaricare</summary>
    Public Function GeneraReportPDF(ByVal DataReportDa As Integer, ByVal DataReportA As Integer, ByVal FiltraReparto As String, ByVal FiltraLinea As String) As String
        ' DataReportDa and DataReportA are days written as yyyyMMdd integers. Every day section is
        ' added to one Report object, which is written to disk only after all days succeed.
        Dim DBAzienda_Data As New OdbcConnection
        Try
            ' One connection serves the main query and all per-row lookups of every day; it stays
            ' open for the whole loop.
            DBAzienda_Data.ConnectionString = Login.DBAziendaString
            DBAzienda_Data.Open()

            ' A range gives a name with both ends; a single day drops the second number, so a
            ' repeated request for the same range or day produces the same path.
            Dim NomeFile As String = "Versamenti_" & DataReportDa & "_" & DataReportA & ".pdf"
            If DataReportDa = DataReportA Then NomeFile = "Versamenti_" & DataReportDa & ".pdf"
            ' The file goes into the folder CreatePath returns for the GENERIC area, and NomeFile
            ' is appended directly, so that path is used as a folder prefix.
            Dim PathFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Cartella, "GENERIC", "", "", 0, "") & NomeFile
            Dim Report As New Siberix.Report.Report

            ' The loop steps through plain integers, so a range crossing a month end also visits
            ' numbers such as a month's 32nd to 99th day. Only values that Utility.IsDate accepts
            ' get a section. If DataReportDa is above DataReportA, the loop runs zero times.
            For i As Integer = DataReportDa To DataReportA
                If Utility.IsDate(i) = True Then
                    ' Each day gets its own section, so the header carrying that day's date
                    ' repeats only on that day's pages.
                    Dim Section As Section.ISection = Report.AddSection()
                    Section.PageSize = PageSizes.A4
                    Section.PageOrientation = PageOrientation.Landscape
                    GeneraReportPDF_Header(Section, i)
                    GeneraReportPDF_Footer(Section)

                    ' All of the day's tables are nested under this single container, which
                    ' GeneraReportPDF_Dati fills.
                    Dim ContainerDati As IContainer = Section.AddContainer("ContainerDati")

                    'Dati report
                    GeneraReportPDF_Dati(DBAzienda_Data, ContainerDati, i, FiltraReparto, FiltraLinea)
                End If
            Next i

            ' The header and footer builders log and swallow their own errors, while a failure in
            ' a day's data stops generation before a file is published.
            Report.Publish(PathFile, FileFormat.PDF)
            ' This closes the connection on the success path; the Finally block covers every path
            ' that throws before it.
            DBAzienda_Data.Close()

            ' The caller receives the value CryptData makes from the full path, not the bare path.
            Return Utility.CryptData(PathFile)
        Catch ex As Exception
            ' Any failure, including one rethrown by GeneraReportPDF_Dati or raised by Publish, is
            ' logged under the login's user and turned into an empty string for the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' This runs after both the return and the catch, so the connection is never left open
            ' whether or not the day loop threw.
            If DBAzienda_Data.State <> ConnectionState.Closed Then DBAzienda_Data.Close()
        End Try
    End Function

#Region "Header"
    ''' <summary>
    ''' Builds the repeating page header of one day section: an optional logo at the top left and a
    ''' title with the day written as dd/MM/yyyy. All exceptions are logged and swallowed, so a bad
    ''' logo or date still lets the day's data be rendered.
    ''' </summary>
    Private Sub GeneraReportPDF_Header(ByRef Section As Section.ISection, ByVal DataReport As Integer)
        Try
            ' The title style is 20 point bold Arial in black.
            Dim StyleHeader As New Text.Style(New Font("Arial", 20, FontStyle.Bold), Brushes.Black)

            Dim HeaderRip As Section.IHeader = Section.AddHeader
            ' The logo is optional: when the file is absent, the header holds only the title
            ' table.
            Dim LogoVelvoro As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Immagine, "GENERIC", "", "", 0, "") & "LogoVelvoro.jpg"
            If System.IO.File.Exists(LogoVelvoro) = True Then
                ' FromFile keeps the file open until ImageOriginal is disposed, which happens
                ' right after the thumbnail is drawn.
                Dim ImageOriginal As System.Drawing.Image = System.Drawing.Image.FromFile(LogoVelvoro)
                ' The logo is stretched to 105x70 whatever its proportions, into a bitmap of the
                ' default format, which Graphics.FromImage takes also for an indexed logo.
                Dim ImageThumb As System.Drawing.Image = New System.Drawing.Bitmap(105, 70)
                ' The Graphics object draws onto the 105x70 bitmap, so the whole logo is scaled
                ' into that rectangle.
                Dim ElementoGrafico As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(ImageThumb)
                ' These three settings trade drawing speed for smoother scaling of the shrunk
                ' logo.
                ElementoGrafico.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
                ElementoGrafico.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                ElementoGrafico.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
                Dim Rect As New System.Drawing.Rectangle(0, 0, 105, 70)
                ElementoGrafico.DrawImage(ImageOriginal, Rect)
                ' Both the Graphics object and the source image are disposed once drawn, leaving
                ' only the thumbnail bitmap in use.
                ElementoGrafico.Dispose()
                ImageOriginal.Dispose()

                ' The thumbnail is wrapped for the report library and compressed with Flate, which
                ' is lossless, so the resized pixels are kept as drawn.
                Dim ImageElab As New Siberix.Graphics.Image(ImageThumb)
                ImageElab.Preferences.Compressor = (New Siberix.Graphics.Image.Compressors.FlateCompressor)

                'Logo
                HeaderRip.AddImage(ImageElab, 10, 10)
            End If

            ' The title table starts at x 150. The logo drawn at x 10 with width 105 ends at x
            ' 115, so the two never overlap.
            Dim Table As Table.ITable = HeaderRip.AddTable(150, 20)
            ' With zero spacing, the table's position is exactly the offset given to AddTable.
            Table.Spacings.All = 0

            Dim Row As Table.IRow = Table.AddRow

            Dim Cell As Table.ICell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle

            Dim Text As Text.IText = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StyleHeader
            ' DataReport is converted to text and parsed as yyyyMMdd with a fresh
            ' DateTimeFormatInfo, so the current culture plays no part. A value IsDate accepted
            ' but ParseExact rejects throws here, and the catch drops the whole title.
            Text.AddContent("Versamenti del giorno " & DateTime.ParseExact(DataReport, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))

            ' Repeat puts the same header on every page of the day section, not just the first.
            HeaderRip.Repeat = True
        Catch ex As Exception
            ' Header errors are logged only, so the day is still produced without a title.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Footer"
    ''' <summary>
    ''' Attaches page numbering and a print timestamp footer to one day section. Errors are logged
    ''' and swallowed.
    ''' </summary>
    Private Sub GeneraReportPDF_Footer(ByRef Section As Section.ISection)
        Try
            Dim StyleFooter As New Text.Style(New Font("Arial", 8), Brushes.Black)

            Dim PageNumbering As New Section.PageNumbering
            ' {0} and {2} are placeholders the page numbering fills at publish time; the text
            ' around them is printed as written.
            PageNumbering.Template = "Pagina {0} di {2}"
            PageNumbering.Style = StyleFooter
            ' OffsetY places the page number 13 units from the footer's reference edge, in the
            ' same units as the other layout offsets.
            PageNumbering.OffsetY = 13
            ' Continue and SkipFirst are both set explicitly, so this section's numbering takes no
            ' defaults from the library.
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False

            Section.PageNumbering = PageNumbering

            Dim Footer As Section.IFooter = Section.AddFooter
            Footer.Repeat = True
            ' A fixed 20 unit footer with Repeat makes the timestamp appear on every page of the
            ' section.
            Footer.Height = 20

            Dim Row As Text.IText
            ' The timestamp text starts 15 units in from the left of the footer.
            Row = Footer.AddText(15, 0)
            Row.Style = StyleFooter
            Row.Alignment = TextAlignment.Left
            ' The timestamp reads Date.Now at the moment the section is built, not when the file
            ' is published.
            Row.AddContent("Stampato il " & Date.Now.ToString("dd/MM/yyyy") & " alle " & Date.Now.ToString("HH:mm"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Dati"
    ''' <summary>
    ''' Renders one day's data into Container. It queries the day's recordings, buffers them, and
    ''' walks them in sort order, keeping running sums for the current product row and the current
    ''' plant. It emits product rows and plant totals whenever a break key changes. Exceptions are
    ''' logged and rethrown, so one bad row abandons the whole report.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati(ByRef DBData As OdbcConnection, ByVal Container As IContainer, ByVal DataReport As Integer, ByVal FiltraReparto As String, ByVal FiltraLinea As String)
        Try
            ' Every line block becomes one row of this outer table. The 70 unit top spacing leaves
            ' room above the first block.
            Dim TablePrincipale As Table.ITable = Container.AddTable
            TablePrincipale.Spacings.Top = 70
            TablePrincipale.Spacings.Bottom = 20
            TablePrincipale.Spacings.Horizontal = 20

            Dim Table As Table.ITable = Nothing
            ' Work center records keyed by code. Each row is looked up here to decide whether the
            ' checked quantity or the produced quantity feeds the efficiency counters.
            Dim HashImpianti As Hashtable = FunzioniAnagrafiche.RecuperaHashImpianti(DBData, False)

            ' Values bound to the ODBC ? placeholders. ODBC binds them by position, so values must
            ' be added in the same order as their placeholders are appended to SqlQuery.
            Dim ParametriSql As New Generic.List(Of String)
            Dim SqlQuery As String = "SELECT * FROM dt_ordprz_ril"
            ' The day is taken from the integer parameter, not from user text, so the two literals
            ' always hold a real yyyy-MM-dd date. Together they keep rows whose start lies from
            ' 00:00:00 to 23:59:59 of that day.
            SqlQuery &= " WHERE DATAORAINIZIO>='" & DateTime.ParseExact(DataReport, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd") & " 00:00:00'"
            SqlQuery &= " AND DATAORAINIZIO<='" & DateTime.ParseExact(DataReport, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd") & " 23:59:59'"

            ' When all lines are authorized, no line condition is added. Boolean.Parse accepts
            ' only true or false text; anything else throws, the catch below logs it and no report
            ' is produced.
            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") = True AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) = True Then

            ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") = True AndAlso (ListaFunzioni("LINEEAUTORIZZATE") & "").Trim <> "" Then
                ' The authorized list's placeholders are appended first, so its values take the
                ' first positions in ParametriSql.
                SqlQuery &= " AND LINEAPRODUZIONE IN(" & CreaSegnapostiSql((ListaFunzioni("LINEEAUTORIZZATE") & "").Trim, ParametriSql) & ")"
            Else
                ' With no authorization entry, the query only admits rows whose line equals the
                ' empty string.
                SqlQuery &= " AND LINEAPRODUZIONE IN('')"
            End If

            If (FiltraLinea & "").Trim <> "" Then
                ' A line filter is added on top of the authorization clause, so only lines that
                ' are both authorized and requested are returned. When a line filter is given, the
                ' department filter is ignored.
                SqlQuery &= " AND LINEAPRODUZIONE IN(" & CreaSegnapostiSql(FiltraLinea, ParametriSql) & ")"
            ElseIf (FiltraReparto & "").Trim <> "" Then
                ' The department filter applies only when no line filter was given, and it still
                ' stays within the authorized lines.
                SqlQuery &= " AND REPARTO IN(" & CreaSegnapostiSql(FiltraReparto, ParametriSql) & ")"
            End If

            ' The control-break walk below depends on this order. Department, line, work center,
            ' product and crew size must come first so that each product row and each plant appear
            ' as one contiguous run. The product comparison uses the phase's product code, so runs
            ' stay contiguous only where that code matches the CODICEPRODOTTO column.
            SqlQuery &= " ORDER BY REPARTO,LINEAPRODUZIONE,CENTRODILAVORO,CODICEPRODOTTO,NUMDIPENDENTI,DATAORAINIZIO,DATAORAFINE,CHIAVEORDINE,CHIAVEFASE,CHIAVE"

            ' False after the first row. The department, line and plant branches check it so that
            ' nothing is flushed before any data has been summed.
            Dim FirstOrderProd As Boolean = True
            Dim OldReparto As String = ""
            Dim OldLinea As String = ""
            Dim OldImpianto As String = ""

            Dim OldProdotto As String = ""
            Dim OldDescProd As String = ""

            ' The crew size of the current product row, taken from NUMDIPENDENTI. A change starts
            ' a new product row even when the product is the same.
            Dim Dipendenti As Decimal = 0
            ' SumQtaProdotta, SumOre, SumPersone and SumOrePersone are plant-level totals. The
            ' product-level sums below are reset at every product row, and these only at a plant,
            ' line or department change.
            Dim SumQtaProdotta As Decimal = 0
            Dim SumOre As Decimal = 0
            Dim SumPersone As Decimal = 0
            Dim SumOrePersone As Decimal = 0
            Dim DipendentiProdotto As Decimal = 0
            Dim SumQtaOrdine As Decimal = 0
            Dim SumErogato As Decimal = 0
            Dim SumOreProdotto As Decimal = 0
            ' Order keys already counted in SumQtaOrdine for the current product row, cleared
            ' whenever a new row begins.
            Dim OrdiniContati As New Generic.List(Of Integer)

            Dim SumPzHT As Decimal = 0
            Dim SumPzH As Decimal = 0

            ' The order key of the last row read. Along with TempoPrevistoOrdine and
            ' QuantitaOrdine, it describes only the group's last order when the efficiency is
            ' computed.
            Dim kOrd As Integer = 0
            Dim TempoPrevistoOrdine As Decimal = 0
            Dim QuantitaOrdine As Decimal = 0
            ' Three slots for the efficiency calculation: index 0 sums quantity, index 1 sums net
            ' hours, and index 2 holds the crew size of the latest row rather than a sum.
            Dim SumPzOreSuQtaValide As New ArrayList
            SumPzOreSuQtaValide.Add(0)
            SumPzOreSuQtaValide.Add(0)
            SumPzOreSuQtaValide.Add(0)
            ' Efficiencies of the product rows closed under the current plant; their mean becomes
            ' the plant's efficiency.
            Dim ArrayEfficienze As New ArrayList

            Dim DA As New OdbcDataAdapter(SqlQuery, DBData)
            ' Adds one positional parameter per collected value, in the order the placeholders
            ' were written.
            For Each ValoreParametro As String In ParametriSql
                DA.SelectCommand.Parameters.AddWithValue("?", ValoreParametro)
            Next
            ' All rows are loaded into a DataTable first, so the connection is free for the order,
            ' phase, plant and line lookups made while the rows are walked.
            Dim DT As New DataTable
            DA.Fill(DT)
            Dim DBRead As IDataReader = DT.CreateDataReader
            While DBRead.Read
                'RECUPERO OID CON DESCRIZIONI
                Dim RecuperaRigaOrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, DBRead("CHIAVEORDINE"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testo)
                ' A missing order or phase stops the day and, with it, the whole report.
                If RecuperaRigaOrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

                ' The phase supplies the product code used as a break key. A missing phase throws,
                ' with its key in the message.
                Dim RecuperaFasediProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(DBData, DBRead("CHIAVEFASE"))
                If RecuperaFasediProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione" & DBRead("CHIAVEFASE"))

                ' True when any of the five break keys differs from the previous row, which is
                ' exactly when one of the branches below starts a new product row. On the first
                ' row the Old values are still empty, so it is normally true.
                Dim NuovoGruppo As Boolean = (OldReparto & "").Trim <> DBRead("REPARTO") OrElse (OldLinea & "").Trim <> DBRead("LINEAPRODUZIONE") OrElse (OldImpianto & "").Trim <> DBRead("CENTRODILAVORO") OrElse (OldProdotto & "").Trim <> RecuperaFasediProduzione.CodiceProdotto OrElse Dipendenti <> Decimal.Parse(DBRead("NUMDIPENDENTI"))
                ' Clearing here restarts the once-per-order counting of SumQtaOrdine for the
                ' product row that is about to begin.
                If NuovoGruppo Then OrdiniContati.Clear()

                ' A department change closes everything open. The previous product row and its
                ' plant total are written into the previous line table, and then a fresh line
                ' block is opened. Table is assigned only here and in the line branch; later
                ' branches write into whichever line table is current.
                If (OldReparto & "").Trim <> DBRead("REPARTO") Then

                    If FirstOrderProd = False Then
                        'End ordine produzione
                        'Calcolo efficenza prodotto
                        Dim Efficienza As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, OldProdotto, SumPzOreSuQtaValide, HashImpianti, OldImpianto, kOrd, TempoPrevistoOrdine, QuantitaOrdine)
                        ' The closing product's efficiency joins the list before the plant total
                        ' averages it. For example, 80 and 100 give a plant efficiency of 90.
                        ArrayEfficienze.Add(Efficienza)

                        ' The plant-level SumPersone and SumOrePersone are passed by reference, so
                        ' this call adds the product's crew size and its hours per person to them
                        ' before the plant total reads them.
                        GeneraReportPDF_Dati_Prodotto(DBData, Table, OldProdotto, OldDescProd, DipendentiProdotto, SumQtaOrdine, SumErogato, SumOreProdotto, SumPzH, SumPzHT, Efficienza, SumPersone, SumOrePersone)

                        ' The plant total uses OldImpianto, because the Old values still describe
                        ' the block being closed.
                        GeneraReportPDF_Dati_ImpiantoTotale(Table, OldImpianto, SumQtaProdotta, SumOre, ArrayEfficienze, SumPersone, SumOrePersone)
                        SumQtaProdotta = 0
                        SumOre = 0

                        SumPersone = 0
                        SumOrePersone = 0

                        ' A new list and a new three-slot counter give the next plant a clean
                        ' start; the counter needs three zeroed slots because later code indexes 0
                        ' to 2 directly.
                        ArrayEfficienze = New ArrayList

                        SumPzOreSuQtaValide = New ArrayList
                        SumPzOreSuQtaValide.Add(0)
                        SumPzOreSuQtaValide.Add(0)
                        SumPzOreSuQtaValide.Add(0)

                        DipendentiProdotto = 0
                        SumQtaOrdine = 0
                        SumErogato = 0
                        SumOreProdotto = 0
                        SumPzHT = 0
                        SumPzH = 0
                    End If


                    Dim Row As Table.IRow
                    Dim Cell As Table.ICell

                    ' Each line block is one cell of the outer table holding its own inner table.
                    ' KeepSolid asks the library to keep that inner table together on a page.
                    Row = TablePrincipale.AddRow

                    Cell = Row.AddCell
                    Table = Cell.AddTable
                    Table.KeepSolid = True

                    'Impostazioni grafiche, Linea, impianto e prodotto
                    GeneraReportPDF_Dati_LineaProd(DBData, Table, DBRead)

                    ' Adds the first plant's title and column header under the line title; the
                    ' product rows for that plant follow in the same inner table.
                    GeneraReportPDF_Dati_Impianto(DBData, Table, DBRead)

                    ' These values are set here and set again at the end of the loop body from the
                    ' same row, so the next row compares against this row either way.
                    Dipendenti = Decimal.Parse(DBRead("NUMDIPENDENTI"))

                    OldProdotto = RecuperaFasediProduzione.CodiceProdotto
                    OldDescProd = RecuperaRigaOrdineProduzione.DescProd
                    TempoPrevistoOrdine = RecuperaRigaOrdineProduzione.TempoTotalePrevisto
                    QuantitaOrdine = RecuperaRigaOrdineProduzione.Quantita


                ElseIf (OldLinea & "").Trim <> DBRead("LINEAPRODUZIONE") Then

                    ' A line change within the same department is handled exactly like a
                    ' department change: it closes the product row and plant total, then opens a
                    ' new line block in the outer table.
                    If FirstOrderProd = False Then
                        'End ordine produzione
                        'Calcolo efficenza prodotto
                        Dim Efficienza As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, OldProdotto, SumPzOreSuQtaValide, HashImpianti, OldImpianto, kOrd, TempoPrevistoOrdine, QuantitaOrdine)
                        ArrayEfficienze.Add(Efficienza)

                        GeneraReportPDF_Dati_Prodotto(DBData, Table, OldProdotto, OldDescProd, DipendentiProdotto, SumQtaOrdine, SumErogato, SumOreProdotto, SumPzH, SumPzHT, Efficienza, SumPersone, SumOrePersone)

                        GeneraReportPDF_Dati_ImpiantoTotale(Table, OldImpianto, SumQtaProdotta, SumOre, ArrayEfficienze, SumPersone, SumOrePersone)
                        SumQtaProdotta = 0
                        SumOre = 0

                        SumPersone = 0
                        SumOrePersone = 0


                        ArrayEfficienze = New ArrayList

                        SumPzOreSuQtaValide = New ArrayList
                        SumPzOreSuQtaValide.Add(0)
                        SumPzOreSuQtaValide.Add(0)
                        SumPzOreSuQtaValide.Add(0)

                        DipendentiProdotto = 0
                        SumQtaOrdine = 0
                        SumErogato = 0
                        SumOreProdotto = 0
                        SumPzHT = 0
                        SumPzH = 0
                    End If


                    Dim Row As Table.IRow
                    Dim Cell As Table.ICell

                    Row = TablePrincipale.AddRow

                    Cell = Row.AddCell
                    Table = Cell.AddTable
                    Table.KeepSolid = True

                    'Impostazioni grafiche, Linea, impianto e prodotto
                    GeneraReportPDF_Dati_LineaProd(DBData, Table, DBRead)

                    GeneraReportPDF_Dati_Impianto(DBData, Table, DBRead)

                    Dipendenti = Decimal.Parse(DBRead("NUMDIPENDENTI"))

                    OldProdotto = RecuperaFasediProduzione.CodiceProdotto
                    OldDescProd = RecuperaRigaOrdineProduzione.DescProd
                    TempoPrevistoOrdine = RecuperaRigaOrdineProduzione.TempoTotalePrevisto
                    QuantitaOrdine = RecuperaRigaOrdineProduzione.Quantita

                ElseIf (OldImpianto & "").Trim <> DBRead("CENTRODILAVORO") Then
                    'Impostazioni grafiche, Linea, impianto e prodotto

                    If FirstOrderProd = False Then
                        'End ordine produzione
                        'Calcolo efficenza prodotto
                        Dim Efficienza As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, OldProdotto, SumPzOreSuQtaValide, HashImpianti, OldImpianto, kOrd, TempoPrevistoOrdine, QuantitaOrdine)
                        ' A plant change within the same line closes the previous product and
                        ' plant into the current line table, then opens the next plant's block in
                        ' that same table without a new line title.
                        ArrayEfficienze.Add(Efficienza)

                        GeneraReportPDF_Dati_Prodotto(DBData, Table, OldProdotto, OldDescProd, DipendentiProdotto, SumQtaOrdine, SumErogato, SumOreProdotto, SumPzH, SumPzHT, Efficienza, SumPersone, SumOrePersone)

                        GeneraReportPDF_Dati_ImpiantoTotale(Table, OldImpianto, SumQtaProdotta, SumOre, ArrayEfficienze, SumPersone, SumOrePersone)

                        SumQtaProdotta = 0
                        SumOre = 0

                        SumPersone = 0
                        SumOrePersone = 0

                        ArrayEfficienze = New ArrayList

                        SumPzOreSuQtaValide = New ArrayList
                        SumPzOreSuQtaValide.Add(0)
                        SumPzOreSuQtaValide.Add(0)
                        SumPzOreSuQtaValide.Add(0)

                        DipendentiProdotto = 0
                        SumQtaOrdine = 0
                        SumErogato = 0
                        SumOreProdotto = 0
                        SumPzHT = 0
                        SumPzH = 0
                    End If

                    ' Only the plant block is added here, so the new plant's rows continue inside
                    ' the current line's table.
                    GeneraReportPDF_Dati_Impianto(DBData, Table, DBRead)

                    Dipendenti = Decimal.Parse(DBRead("NUMDIPENDENTI"))

                    OldProdotto = RecuperaFasediProduzione.CodiceProdotto
                    OldDescProd = RecuperaRigaOrdineProduzione.DescProd
                    TempoPrevistoOrdine = RecuperaRigaOrdineProduzione.TempoTotalePrevisto
                    QuantitaOrdine = RecuperaRigaOrdineProduzione.Quantita

                ElseIf (OldProdotto & "").Trim <> RecuperaFasediProduzione.CodiceProdotto Then
                    'Cambio prodotto ma non impianto
                    'Calcolo efficenza prodotto
                    Dim Efficienza As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, OldProdotto, SumPzOreSuQtaValide, HashImpianti, OldImpianto, kOrd, TempoPrevistoOrdine, QuantitaOrdine)
                    GeneraReportPDF_Dati_Prodotto(DBData, Table, OldProdotto, OldDescProd, DipendentiProdotto, SumQtaOrdine, SumErogato, SumOreProdotto, SumPzH, SumPzHT, Efficienza, SumPersone, SumOrePersone)
                    ' Here the efficiency is stored after the row is drawn, unlike the
                    ' plant-closing branches. The order does not matter, because only the plant
                    ' total reads the list.
                    ArrayEfficienze.Add(Efficienza)

                    SumPzOreSuQtaValide = New ArrayList
                    SumPzOreSuQtaValide.Add(0)
                    SumPzOreSuQtaValide.Add(0)
                    SumPzOreSuQtaValide.Add(0)

                    ' The crew size is taken from the new row so the following rows compare
                    ' against it.
                    Dipendenti = Decimal.Parse(DBRead("NUMDIPENDENTI"))

                    DipendentiProdotto = 0
                    SumQtaOrdine = 0
                    SumErogato = 0
                    SumOreProdotto = 0
                    SumPzHT = 0
                    SumPzH = 0

                ElseIf Dipendenti <> Decimal.Parse(DBRead("NUMDIPENDENTI")) Then
                    'cambio dipendenti
                    'Calcolo efficenza prodotto
                    Dim Efficienza As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, OldProdotto, SumPzOreSuQtaValide, HashImpianti, OldImpianto, kOrd, TempoPrevistoOrdine, QuantitaOrdine)
                    GeneraReportPDF_Dati_Prodotto(DBData, Table, OldProdotto, OldDescProd, DipendentiProdotto, SumQtaOrdine, SumErogato, SumOreProdotto, SumPzH, SumPzHT, Efficienza, SumPersone, SumOrePersone)
                    ArrayEfficienze.Add(Efficienza)

                    SumPzOreSuQtaValide = New ArrayList
                    SumPzOreSuQtaValide.Add(0)
                    SumPzOreSuQtaValide.Add(0)
                    SumPzOreSuQtaValide.Add(0)

                    DipendentiProdotto = 0
                    SumQtaOrdine = 0
                    SumErogato = 0
                    SumOreProdotto = 0
                    SumPzHT = 0
                    SumPzH = 0
                End If

                'Valorizzo le variabili globali con i dati che mi servono per stampare e fare le somme
                DipendentiProdotto = Decimal.Parse(DBRead("NUMDIPENDENTI"))

                ' The order quantity is added once per order within the group: two rows from an
                ' order of 500 show 500.
                If Not OrdiniContati.Contains(RecuperaRigaOrdineProduzione.Chiave) Then
                    ' The order key is remembered so that later rows of the same order in this
                    ' product row skip the quantity below.
                    OrdiniContati.Add(RecuperaRigaOrdineProduzione.Chiave)
                    SumQtaOrdine += RecuperaRigaOrdineProduzione.Quantita
                End If
                ' QUANTITA feeds both the product row (SumErogato) and the plant total
                ' (SumQtaProdotta), so a plant's produced quantity equals the sum of its product
                ' rows.
                SumErogato += Decimal.Parse(DBRead("QUANTITA"))
                ' Net hours are total hours minus pause hours. A row with 8.5 and 0.5 adds 8 to
                ' both the product and the plant sums.
                SumOreProdotto += Decimal.Parse(DBRead("TOTALEORE") - DBRead("TOTOREPAUSAOR"))

                SumQtaProdotta += Decimal.Parse(DBRead("QUANTITA"))
                SumOre += Decimal.Parse(DBRead("TOTALEORE") - DBRead("TOTOREPAUSAOR")) 'Sommo le ore effettive di lavoro

                ' The Old values always describe the last row read, which is what the break tests
                ' on the next row compare against.
                OldReparto = DBRead("REPARTO")
                OldLinea = DBRead("LINEAPRODUZIONE")
                OldImpianto = DBRead("CENTRODILAVORO")

                Dipendenti = Decimal.Parse(DBRead("NUMDIPENDENTI"))

                OldProdotto = RecuperaFasediProduzione.CodiceProdotto
                OldDescProd = RecuperaRigaOrdineProduzione.DescProd
                TempoPrevistoOrdine = RecuperaRigaOrdineProduzione.TempoTotalePrevisto
                QuantitaOrdine = RecuperaRigaOrdineProduzione.Quantita

                ' Only the latest order key is kept, so the second efficiency mode looks up the
                ' combination of the group's last order.
                kOrd = RecuperaRigaOrdineProduzione.Chiave

                ' From here on, every break branch flushes the previous block before opening a new
                ' one.
                FirstOrderProd = False
                'Gestione pezzi ora
                If HashImpianti.ContainsKey(DBRead("CENTRODILAVORO")) = True AndAlso HashImpianti(DBRead("CENTRODILAVORO")).Controllo Then 'Se il centro di lavoro è di controllo prendo il numero sotto
                    ' The ArrayList slots hold Object values, so these additions are resolved at
                    ' run time. Index 2 is overwritten rather than summed, so it ends with the
                    ' last row's crew size.
                    SumPzOreSuQtaValide(0) += DBRead("QUANTITACONTROLLATA")
                    SumPzOreSuQtaValide(1) += (DBRead("TOTALEORE") - DBRead("TOTOREPAUSAOR"))
                    SumPzOreSuQtaValide(2) = DBRead("NUMDIPENDENTI")
                Else 'Altrimenti prendo il numero sopra
                    SumPzOreSuQtaValide(0) += DBRead("QUANTITA")
                    SumPzOreSuQtaValide(1) += (DBRead("TOTALEORE") - DBRead("TOTOREPAUSAOR"))
                    SumPzOreSuQtaValide(2) = DBRead("NUMDIPENDENTI")
                End If
            End While
            ' Only the in-memory reader is closed; the DataTable and the connection are untouched.
            DBRead.Close()

            'Calcolo il dato dell'ultimo prodotto al termine del ciclo WHILE
            If DT.Rows.Count > 0 Then
                'Calcolo efficenza prodotto
                Dim Efficienza As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, OldProdotto, SumPzOreSuQtaValide, HashImpianti, OldImpianto, kOrd, TempoPrevistoOrdine, QuantitaOrdine)
                ' After the loop, the final product row and final plant are still open, so they
                ' are flushed here just as a break would flush them. A day with no rows adds
                ' nothing but the empty outer table.
                ArrayEfficienze.Add(Efficienza)

                ' Table still refers to the last line block, so the final rows land under the last
                ' line title.
                GeneraReportPDF_Dati_Prodotto(DBData, Table, OldProdotto, OldDescProd, DipendentiProdotto, SumQtaOrdine, SumErogato, SumOreProdotto, SumPzH, SumPzHT, Efficienza, SumPersone, SumOrePersone)

                GeneraReportPDF_Dati_ImpiantoTotale(Table, OldImpianto, SumQtaProdotta, SumOre, ArrayEfficienze, SumPersone, SumOrePersone)
            End If
        Catch ex As Exception
            ' Unlike the rendering helpers, this one rethrows after logging, so GeneraReportPDF
            ' reaches its own catch and publishes no file.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub
#End Region


#Region "Divider"
    Private Sub GeneraDocumentoPDF_Dati_Divider(ByRef TablePrincipale As Table.ITable)
        Try
            Dim Styledata As New Text.Style(New Font("Arial", 8), Brushes.Brown)

            Dim Divider As Table.IDivider = TablePrincipale.Divider
            Divider.Height = New FixedHeight(20)
            Divider.Inner = True

            Dim Cell As Table.ICell = Divider.AddCell
            Dim Table As Table.ITable = Cell.AddTable
            Table.Spacings.All = 0

            Dim Row As Table.IRow = Table.AddRow

            Cell = Row.AddCell
            Cell.Borders.Top = New Border(Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom

            Dim Text As Text.IText = Cell.AddText
            Text.Style = Styledata
            Text.Alignment = TextAlignment.Center
            Text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Reparto"
    Private Sub GeneraReportPDF_Dati_Reparto(ByRef Table As Table.ITable, ByVal DBRead As IDataReader)
        Try
            Dim StyleRep As New Text.Style(New Font("Arial", 8), Brushes.Red)

            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As Text.IText

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StyleRep
            Text.AddContent((DBRead("REPARTO") & "").ToString())
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Linea_prod"
    ''' <summary>
    ''' Adds the line title row, showing the LINEAPRODUZIONE code and its description. The
    ''' description is looked up through Utility.GetCodeValue from an_prz_linee, matching CODICE and
    ''' returning DESCRIZIONE. Errors are logged and the title is skipped.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_LineaProd(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal DBRead As IDataReader)
        Try
            Dim StyleLinea As New Text.Style(New Font("Arial", 20), Brushes.Brown)

            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As Text.IText

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Paddings.Vertical = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StyleLinea
            ' The code and the looked-up description are joined with " - " and prefixed with
            ' "Linea ".
            Text.AddContent("Linea " & (DBRead("LINEAPRODUZIONE") & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", DBRead("LINEAPRODUZIONE"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)).ToString())
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Imnpianto"
    ''' <summary>
    ''' Adds one plant block to the line table: a nested table with a bisque title row and the
    ''' column header row. Product and total rows are later added to the line table below it, not
    ''' into this nested table.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_Impianto(ByRef DBData As OdbcConnection, ByRef TableP As Table.ITable, ByVal DBRead As IDataReader)
        Try
            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As Text.IText

            Row = TableP.AddRow
            Cell = Row.AddCell

            Dim TableImp As Table.ITable = Cell.AddTable
            ' KeepSolid keeps the plant title and its column header together on one page.
            TableImp.KeepSolid = True

            Dim sbTitleBrush As SolidColorBrush = New SolidColorBrush(New Color(System.Drawing.Color.Bisque))
            Dim StyleLinea As New Text.Style(New Font("Arial", 12), Brushes.Navy)

            ' The plant record is looked up by the row's CENTRODILAVORO. An empty code means no
            ' record was found, and the throw skips both the title and the header. The catch below
            ' only logs this, so the plant's product rows are still written.
            Dim RecuperaImpiantoProduzione As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, DBRead("CENTRODILAVORO") & "")
            If (RecuperaImpiantoProduzione.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione")

            Row = TableImp.AddRow
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Background.Brush = sbTitleBrush
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.All = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StyleLinea
            Text.AddContent("Impianto " & RecuperaImpiantoProduzione.Codice & " - " & RecuperaImpiantoProduzione.Descrizione)

            ' The column header is added inside the same nested table, directly under the plant
            ' title.
            GeneraReportPDF_Dati_ImpiantoHeader(DBData, TableImp, DBRead, RecuperaImpiantoProduzione.Controllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Prodotti"
    ''' <summary>
    ''' Writes one product row with eight cells, whose relative widths match the header row so the
    ''' columns line up. It also adds this row's crew size and hours per person to the plant totals
    ''' passed by reference. Errors are logged and swallowed.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_Prodotto(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal OldProdotto As String, ByVal OldDescProd As String, ByVal Dipendenti As Decimal, ByVal SumQtaOrdine As Decimal, ByVal SumQtaProdotta As Decimal, ByVal SumOre As Decimal, ByVal SumPzH As Decimal, ByVal SumPzHT As Decimal, ByVal Efficienza As Decimal, ByRef TotalePersone As Decimal, ByRef TotaleOrePersone As Decimal)
        Try
            Dim StyleProdotto As New Text.Style(New Font("Arial", 8), Brushes.Black)

            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As Text.IText

            Row = Table.AddRow

            Cell = Row.AddCell
            ' The widths 36, 8, 10, 10, 8, 10, 10 and 10 are relative and repeat in the header and
            ' total rows; changing one means changing all three.
            Cell.Width = New RelativeWidth(36)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StyleProdotto
            Text.AddContent(OldProdotto & " - " & OldDescProd)

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StyleProdotto
            ' The crew size of the product row, written as its default text form.
            Text.AddContent(Dipendenti)

            ' The plant's N. p. total is the sum of the crew sizes of its product rows. For
            ' example, two rows with 2 and 3 people give 5.
            TotalePersone += Dipendenti

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleProdotto
            ' N0 shows whole numbers with group separators of the current culture.
            Text.AddContent(SumQtaOrdine.ToString("N0"))

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleProdotto
            Text.AddContent(SumQtaProdotta.ToString("N0"))

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleProdotto
            ' Zero or negative hours leave a blank cell rather than 0.00.
            If SumOre > 0 Then
                Text.AddContent(SumOre.ToString("N2"))
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleProdotto
            ' Pieces per hour divided by efficiency, times 100. For example, 400 pieces in 8 hours
            ' give 50 per hour; at 80 efficiency this shows 62.50. It is blank when either value
            ' is not positive, which also avoids dividing by zero.
            If Efficienza > 0 AndAlso SumOre > 0 Then
                Text.AddContent(Decimal.Parse(((SumQtaProdotta / SumOre) / Efficienza) * 100).ToString("N2"))
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleProdotto
            ' Pieces per hour, for example 400 / 8 = 50.00. When hours are not positive, no text
            ' is added to the cell at all.
            If SumOre > 0 Then
                Text.AddContent(Decimal.Parse(SumQtaProdotta / SumOre).ToString("N2"))
            End If

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleProdotto
            ' The efficiency is shown with two decimals and a percent sign, or left blank when it
            ' is zero or below.
            If Efficienza > 0 Then
                Text.AddContent(Efficienza.ToString("N2") & "%")
            Else
                Text.AddContent(" ")
            End If

            ' Adds hours per person to the plant total, for example 8 hours with 2 people adds 4.
            ' With a crew of zero the division throws after all cells are drawn, so the row
            ' appears but adds nothing here.
            TotaleOrePersone += (SumOre / Dipendenti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "ImpianoHeader"
    ''' <summary>
    ''' Writes the grey column header row of a plant block. The cell widths match those of the
    ''' product and total rows, and errors are logged and swallowed.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_ImpiantoHeader(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal DBRead As IDataReader, ByVal ImpiantoControllo As Boolean)
        Try
            Dim sbTitleBrush As SolidColorBrush = New SolidColorBrush(New Color(System.Drawing.Color.LightGray))
            Dim StyleHeader As New Text.Style(New Font("Arial", 8), Brushes.Black)

            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As Text.IText

            Row = Table.AddRow

            Cell = Row.AddCell
            ' This first cell's 36 width, like the rest, must stay aligned with the widths in the
            ' product and total rows.
            Cell.Width = New RelativeWidth(36)
            Cell.Background.Brush = sbTitleBrush
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StyleHeader
            Text.AddContent("Prodotto")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(8)
            Cell.Background.Brush = sbTitleBrush
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StyleHeader
            Text.AddContent("N. p.")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Background.Brush = sbTitleBrush
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StyleHeader
            Text.AddContent("Q. Ordine")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Background.Brush = sbTitleBrush
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StyleHeader
            Text.AddContent("Q. Prodot.")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(8)
            Cell.Background.Brush = sbTitleBrush
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StyleHeader
            Text.AddContent("Tot h.")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Background.Brush = sbTitleBrush
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StyleHeader
            Text.AddContent("Pz/h. teorici")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Background.Brush = sbTitleBrush
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StyleHeader
            Text.AddContent("Pz/h.")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Background.Brush = sbTitleBrush
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StyleHeader
            Text.AddContent("Efficienza")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Imp_tot"
    ''' <summary>
    ''' Writes the two plant total rows. The first holds summed crew sizes, quantity, net hours,
    ''' derived pieces per hour and the mean product efficiency; the second holds the summed hours
    ''' per person. Errors are logged and swallowed.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_ImpiantoTotale(ByRef Table As Table.ITable, ByVal Impianto As String, ByVal TotaleProdotti As Decimal, ByVal TotaleOre As Decimal, ByVal ArrayEfficienze As ArrayList, ByRef TotalePersone As Decimal, ByRef TotaleOrePersone As Decimal)
        Try
            Dim StyleImpianto As New Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As Text.IText

            'Calcolo Efficienza
            Dim Efficienza As Decimal = 0
            ' The plant efficiency is the simple mean of the product efficiencies, zeros included.
            ' For example, 80, 0 and 100 give 180 / 3 = 60. A zero sum leaves it at 0.
            Dim Somma As Decimal = 0
            For Each Eff As Decimal In ArrayEfficienze
                Somma += Eff
            Next
            If Somma > 0 AndAlso ArrayEfficienze.Count > 0 Then Efficienza = Somma / ArrayEfficienze.Count

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(36)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StyleImpianto
            Text.AddContent("Totale impianto")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StyleImpianto
            ' The summed crew sizes are shown with two decimals.
            Text.AddContent(Decimal.Parse(TotalePersone).ToString("N2"))

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleImpianto
            ' The order quantity column stays blank at plant level.
            Text.AddContent(" ")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleImpianto
            ' This is the plant's summed QUANTITA, which equals the sum of the produced quantities
            ' of its product rows.
            Text.AddContent(Decimal.Parse(TotaleProdotti).ToString("N0"))

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleImpianto
            ' Unlike the product row, the plant hours are printed even when they are zero.
            Text.AddContent(Decimal.Parse(TotaleOre).ToString("N2"))

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleImpianto
            ' Uses the same formula as the product row, applied to plant totals and the mean
            ' efficiency. For example, 1000 pieces in 20 hours at 60 shows 83.33.
            If TotaleOre > 0 AndAlso Efficienza > 0 Then
                Text.AddContent(Decimal.Parse(((TotaleProdotti / TotaleOre) / Efficienza) * 100).ToString("N2"))
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleImpianto
            ' Plant pieces per hour, for example 1000 / 20 = 50.00, or blank when there are no
            ' hours.
            If TotaleOre > 0 Then
                Text.AddContent(Decimal.Parse(TotaleProdotti / TotaleOre).ToString("N2"))
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleImpianto
            ' The check rounds first, so a mean below 0.5 shows blank. Math.Round rounds half to
            ' even, so exactly 0.5 also rounds to 0 and shows blank.
            If Math.Round(Efficienza, 0) <> 0 Then
                Text.AddContent(Efficienza.ToString("N2") & "%")
            Else
                Text.AddContent(" ")
            End If

            Row = Table.AddRow
            ' The bottom spacing separates this plant's totals from the next block in the same
            ' line table.
            Row.Spacings.Bottom = 10

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(36)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StyleImpianto
            Text.AddContent("Totale ore / n. persone impianto ")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StyleImpianto
            ' The hours per person summed over the plant's product rows. For example, rows adding
            ' 4 and 2 show 6.00.
            Text.AddContent(Decimal.Parse(TotaleOrePersone).ToString("N2"))

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleImpianto
            Text.AddContent(" ")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleImpianto
            Text.AddContent("")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StyleImpianto
            Text.AddContent(" ")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleImpianto
            Text.AddContent(" ")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleImpianto
            Text.AddContent("")

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Bottom
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Far
            Text.Style = StyleImpianto
            Text.AddContent(" ")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Utility"
    ''' <summary>
    ''' Computes a product row's efficiency from the counters (index 0 quantity, 1 net hours, 2 crew
    ''' size) and the last order's planned time and quantity. The formula depends on the company
    ''' parameter MODALITASTAMPA, and any other value or a missing key returns 0. On error it logs
    ''' and returns Nothing, which is 0 for Decimal.
    ''' </summary>
    Private Function GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(ByRef DBData As OdbcConnection, ByVal CodiceProdotto As String, ByVal ArrayEfficienze As ArrayList, ByVal HashImpianti As Hashtable, ByVal Impianto As String, ByVal kOrd As Integer, ByVal TempoPrevistoOrdine As Decimal, ByVal QuantitaOrdine As Decimal) As Decimal
        Try
            Dim Efficienza As Decimal = 0
            ' First mode: the planned time per piece, times 100, is divided by the actual hours
            ' per piece times the crew size. For example, planned 10 for 500 pieces gives 2; 8
            ' hours for 400 pieces with crew 2 gives 0.04; the efficiency is 2 / 0.04 = 50. If any
            ' of the five inputs is not positive, the result stays 0.
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") = True AndAlso ((Login.ParametriAziendali("MODALITASTAMPA")) & "") = "VELVORO" Then
                'Calcolo Efficienza
                If ArrayEfficienze(0) > 0 AndAlso ArrayEfficienze(1) > 0 AndAlso ArrayEfficienze(2) > 0 AndAlso TempoPrevistoOrdine > 0 AndAlso QuantitaOrdine > 0 Then
                    Efficienza = ((TempoPrevistoOrdine / QuantitaOrdine) * 100) / (((ArrayEfficienze(1) / ArrayEfficienze(0)) * ArrayEfficienze(2)))
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") = True AndAlso ((Login.ParametriAziendali("MODALITASTAMPA")) & "") = "GALDANEX" Then
                ' Second mode: the data comes from the combination linked to the group's last
                ' order key. When no combination is found, the efficiency stays 0.
                Dim RecuperaCombinazionePresseStampiMescoleSuOrdine As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBData, kOrd)
                If RecuperaCombinazionePresseStampiMescoleSuOrdine.Chiave > 0 Then
                    Dim TempoPressa As Decimal = 0
                    ' Only the first parameter whose Parametro equals 5 is used, and its
                    ' ValoreNumerico1 becomes TempoPressa. Without one, TempoPressa stays 0 and no
                    ' efficiency is computed.
                    Dim ListaParametriTempoPressa As Generic.List(Of PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro) = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_Parametri_DaChiaveCombinazione(DBData, RecuperaCombinazionePresseStampiMescoleSuOrdine.Chiave)
                    For Each ParametroTempoPressa As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro In ListaParametriTempoPressa
                        If ParametroTempoPressa.Parametro = 5 Then
                            TempoPressa = ParametroTempoPressa.ValoreNumerico1
                            Exit For
                        End If
                    Next

                    Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
                    ' A missing stamp detail throws, and the catch below turns that into a 0
                    ' efficiency for this product only.
                    Dim RecuperaDettaglioStampo As PWKernel.FunzioniProdotti.DettStampo = FunzioniProdotti.RecuperaDettagliStampo(DBData, RecuperaCombinazionePresseStampiMescoleSuOrdine.ChiaveDettaglioStampo)
                    If RecuperaDettaglioStampo.Chiave <= 0 Then Throw New Exception("er_ RecuperaDettagliStampoGALDANEX")

                    If TempoPressa <> 0 AndAlso RecuperaDettaglioStampo.NumeroPosizioni <> 0 Then
                        ' For example, a TempoPressa of 120 gives a Denominatore of 3600 / 120 =
                        ' 30.
                        Dim Denominatore As Decimal = Decimal.Parse(3600 / TempoPressa)

                        ' The quantity is divided by the number of positions and rounded up, so
                        ' 250 pieces over 4 positions count as 63 cycles, not 62.5.
                        Dim QtaRitornataCicliML As Decimal = System.Math.Ceiling(ArrayEfficienze(0) / RecuperaDettaglioStampo.NumeroPosizioni)
                        Dim OreLavoroCicli As Decimal = 0
                        ' Cycles divided by net hours: 63 cycles in 3 hours give 21. If either
                        ' value is 0, the result stays 0 and no division happens.
                        If QtaRitornataCicliML <> 0 AndAlso ArrayEfficienze(1) <> 0 Then OreLavoroCicli = QtaRitornataCicliML / ArrayEfficienze(1)
                        ' Continuing the example, 21 / 30 * 100 = 70 efficiency.
                        If Denominatore <> 0 AndAlso OreLavoroCicli <> 0 Then Efficienza = (OreLavoroCicli / Denominatore) * 100
                    End If
                End If
            End If

            ' A result of 0 makes the product row leave its theoretical and efficiency cells
            ' blank, and still counts toward the plant mean.
            Return Efficienza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing gives 0, so a failed calculation looks the same as a missing one
            ' in the report.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into ODBC ? placeholders and appends the values to ParametriSql
    ''' in the same order. For example, "L1,L2,L3" adds three values and returns "?,?,?".
    ''' </summary>
    Private Function CreaSegnapostiSql(ByVal ElencoValori As String, ByVal ParametriSql As Generic.List(Of String)) As String
        ' Values are split but not trimmed, so "L1, L2" binds " L2" with its leading space. An
        ' empty string yields one empty value and one placeholder.
        Dim Valori As String() = ElencoValori.Split(","c)
        ParametriSql.AddRange(Valori)
        ' The count of ? marks always equals the count of values just added, which keeps
        ' positional binding aligned.
        Return String.Join(",", Enumerable.Repeat("?", Valori.Length))
    End Function
#End Region


End Class
