' Builds a yearly production-scrap report for one plant, or for a comma-separated list of
' production lines, either as a landscape A4 PDF or as an Excel sheet. Each entry point returns
' the output path passed through Utility.CryptData, or an empty string after logging a failure.
' GeneraReportPDF opens one ODBC connection and lends it to the header, footer and data builders.
' Those builders read monthly totals from velvoro_st_ordprz and defect totals from
' velvoro_st_difprz, then draw a month table and charts. GeneraReportExcel fills a row list and a
' "row/column" style map that the GeneraExcel_* helpers extend in call order, then hands both to
' ExcelMaker.
Imports System.Drawing

Public Class VELVORO_ReportScartiProd
    ''' <summary>
    ''' Login supplies DBAziendaString for every connection opened by the two entry points and
    ''' Utente for most error logging. The same login is also passed to each TelnoVan and PWKernel
    ''' helper built in this class, so all of them work against the same company database.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    Private Language As Dictionary(Of String, String)
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Private ListaParametri As Dictionary(Of String, String)

    ''' <summary>
    ''' Stores the login and builds from it the Utility instance used for paths, SQL date fragments,
    ''' code lookups, logging and CryptData, plus the two kernel helpers. The two dictionaries are
    ''' kept as the references passed in. No connection is opened here; each entry point opens and
    ''' closes its own.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String), ByVal ListaParametriValue As Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
        ListaParametri = ListaParametriValue
    End Sub

    ''' <summary>
    ''' PDF entry point. With a non-blank ImpiantoSel, the whole document covers that plant: filters
    ''' and title use the plant, and LineaSel only reaches the chart file names. Otherwise LineaSel
    ''' is split on commas and each code gets its own section with header, footer, table and charts.
    ''' The single connection opened here is shared by every helper and closed in Finally.
    ''' </summary>
    Public Function GeneraReportPDF(ByVal AnnoSel As Integer, ByVal ImpiantoSel As String, ByVal LineaSel As String) As String
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim NomeDocumento As String = "ScartiProd_"
            ' The file name depends only on the selection and the year, so repeating a selection
            ' targets the same path. Plant "P1" with year Y gives ScartiProd_P1_Y.pdf, and lines
            ' "L1,L2" give ScartiProd_L1_L2_Y.pdf once commas become underscores. A Nothing
            ' ImpiantoSel counts as blank; LineaSel must then be non-Nothing, otherwise Replace
            ' throws and the method returns an empty string.
            If If(ImpiantoSel, "").Trim <> "" Then
                NomeDocumento &= ImpiantoSel & "_" & AnnoSel & ".pdf"
            Else
                NomeDocumento &= LineaSel.Replace(",", "_") & "_" & AnnoSel & ".pdf"
            End If

            ' The same Generic folder also receives the temporary chart PNGs written by the two
            ' chart helpers, which the data builder deletes after copying them into the report.
            Dim DocumentoPDF As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") + NomeDocumento

            'creo il documento
            Dim report As New Siberix.Report.Report
            Dim section As Siberix.Report.Section.ISection
            ' The first section is created before the plant/line branch, so the plant case and the
            ' first line of the multi-line case both use it. Lines after the first add their own
            ' sections inside the loop.
            section = report.AddSection()
            section.PageSize = Siberix.Report.PageSizes.A4
            section.PageOrientation = Siberix.Report.PageOrientation.Landscape

            'creo il footer
            GeneraReportPDF_Footer(section)

            'tratto diversamente se è su impianto o thread multipli
            If If(ImpiantoSel, "").Trim <> "" Then
                ' In plant mode there is a single header, container and data block. LineaSel is
                ' passed along but the header title and the data filters use ImpiantoSel.
                GeneraReportPDF_Header(section, DBData, AnnoSel, ImpiantoSel, LineaSel)

                Dim Container As Siberix.Report.IContainer
                ' Each section receives its body through one container, which GeneraReportPDF_Dati
                ' fills with the monthly table followed by the row of charts. Every section uses
                ' the same container name.
                Container = section.AddContainer("ContainerDati")
                GeneraReportPDF_Dati(DBData, Container, AnnoSel, ImpiantoSel, LineaSel)
            Else
                ' Split keeps empty entries, so "L1,,L2" or a trailing comma yields a blank code
                ' that still gets a section and queries with an empty filter. A single code
                ' without commas produces a one-element array and behaves like the plant path,
                ' apart from the title and filters.
                Dim arrLinee() As String = LineaSel.Split(",")
                ' PrimaLinea lets the first line reuse the section created above; every later line
                ' gets a fresh A4 landscape section with its own footer and page numbering before
                ' its header is added.
                Dim PrimaLinea As Boolean = True
                For Each singolaLinea As String In arrLinee
                    ' From the second line on, a new section with its own footer keeps each header apart.
                    If Not PrimaLinea Then
                        section = report.AddSection()
                        section.PageSize = Siberix.Report.PageSizes.A4
                        section.PageOrientation = Siberix.Report.PageOrientation.Landscape
                        GeneraReportPDF_Footer(section)
                    End If
                    PrimaLinea = False
                    ' The header receives the single line code rather than the full list, so each
                    ' section's title and description lookup name only its own line.
                    GeneraReportPDF_Header(section, DBData, AnnoSel, ImpiantoSel, singolaLinea)

                    Dim Container As Siberix.Report.IContainer
                    Container = section.AddContainer("ContainerDati")
                    ' Data are queried per line code, so each section's table, trend chart and
                    ' defect chart describe one line only, never the sum over the selected lines.
                    GeneraReportPDF_Dati(DBData, Container, AnnoSel, ImpiantoSel, singolaLinea)
                Next
            End If

            'pubblica il documento come PDF su disco
            report.Publish(DocumentoPDF, Siberix.Report.FileFormat.Pdf)

            DBData.Close()

            ' Callers receive the CryptData form of the PDF path, not the raw path. An empty
            ' string means an exception reached this method's Catch and was logged under the
            ' login's user.
            Return Utility.CryptData(DocumentoPDF)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Runs on both success and failure. The state check avoids a second Close after the
            ' explicit close above, while still releasing the connection when an exception left it
            ' open.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds a repeating page header holding the optional logo and a bold 18-point title. The title
    ''' names the plant or line and its description, which GetCodeValue looks up in an_prz_impianti
    ''' or an_prz_linee by CODICE. Only ImpiantoSel and LineaSel are read; the integer parameter is
    ''' not used. On error the exception is logged and the header keeps whatever parts were already
    ''' added.
    ''' </summary>
    Private Sub GeneraReportPDF_Header(ByRef Section As Siberix.Report.Section.ISection, ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal MeseSel As Integer, ByVal ImpiantoSel As String, ByVal LineaSel As String)
        Try
            Dim styleHeader As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 18.0!, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim header As Siberix.Report.Section.IHeader = Section.AddHeader
            'inserisco il logo
            Dim logo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Graphics, "GENERIC", "", "", 0, "") + "LogoVelvoro.jpg"
            If System.IO.File.Exists(logo) Then
                Dim OldImg As Image = Image.FromFile(logo)
                ' The logo is stretched into a fixed 105x70 bitmap with high-quality resampling,
                ' so a source of any size or aspect ratio ends up in exactly that box before it is
                ' embedded.
                Dim NewImg As Image = New Bitmap(105, 70)
                Dim gr As Graphics = Graphics.FromImage(NewImg)
                gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                gr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                gr.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

                Dim r As New Rectangle(0, 0, 105, 70)
                gr.DrawImage(OldImg, r)
                gr.Dispose()
                ' The source image is released once it has been drawn into NewImg; only the
                ' resampled copy goes into the report.
                OldImg.Dispose()

                Dim imageGR As Siberix.Graphics.Image
                imageGR = New Siberix.Graphics.Image(NewImg)
                imageGR.Preferences.Compressor = New Siberix.Graphics.Image.Compressors.FlateCompressor
                ' Placed at (10,10), the 105-pixel-wide logo ends at x 115. The title table added
                ' next starts at x 150, so the two do not overlap.
                header.AddImage(imageGR, 10, 10)
            End If

            Dim tblGenerale As Siberix.Report.Table.ITable
            ' The title table sits at (150,20) with zero spacing, and its single cell uses
            ' RelativeWidth(100), so it takes the table's full width.
            tblGenerale = header.AddTable(150, 20)
            tblGenerale.Spacings.All = 0

            Dim rigaDati As Siberix.Report.Table.IRow
            rigaDati = tblGenerale.AddRow

            Dim cellaDati As Siberix.Report.Table.ICell
            cellaDati = rigaDati.AddCell
            cellaDati.Width = New Siberix.Report.RelativeWidth(100)
            cellaDati.Paddings.Vertical = 1
            cellaDati.Paddings.Horizontal = 3
            cellaDati.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside

            Dim textDati As Siberix.Report.Text.IText
            textDati = cellaDati.AddText
            textDati.Alignment.Horizontal = Siberix.Report.Alignment.Left
            textDati.Style = styleHeader

            ' Plant mode wins whenever ImpiantoSel is non-blank, so a line code passed alongside a
            ' plant is ignored in the title. The trailing empty-string concatenation turns a
            ' Nothing description into an empty string.
            If If(ImpiantoSel, "").Trim <> "" Then
                textDati.AddContent("Scarti produzione impianto " & ImpiantoSel & " - " & Utility.GetCodeValue(DBData, "an_prz_impianti", ImpiantoSel, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                textDati.AddContent("Scarti produzione linea " & LineaSel & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", LineaSel, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If

            ' Repeat is set after the content is added, so every page of the section carries the
            ' same logo and title.
            header.Repeat = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the section's page numbering and a one-line footer with the print timestamp, both in
    ''' 8-point Arial. It runs once for each section, so in a multi-line report every line's section
    ''' gets its own PageNumbering object and footer. Errors are only logged.
    ''' </summary>
    Private Sub GeneraReportPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim styleFooter As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0!), Siberix.Graphics.Brushes.Black)

            'inserisco la numerazione pagine
            Dim npag As New Siberix.Report.Section.PageNumbering
            npag.Template = "Pagina {0} di {2}"
            npag.Style = styleFooter
            npag.OffsetY = 13
            npag.Continue = False
            npag.SkipFirst = False
            ' The numbering object is assigned to the section rather than added to the footer, so
            ' it belongs to the section being built and not to any other section.
            Section.PageNumbering = npag

            Dim footer As Siberix.Report.Section.IFooter
            footer = Section.AddFooter
            footer.Repeat = True
            footer.Height = 13

            Dim textLeft As Siberix.Report.Text.IText
            textLeft = footer.AddText(15, 0)
            textLeft.Style = styleFooter
            textLeft.Alignment = Siberix.Report.TextAlignment.Left
            ' The timestamp is fixed when the section is built, in dd/MM/yyyy and HH:mm form. Now
            ' is read twice, so the two parts come from separate clock readings.
            textLeft.AddContent("Stampato il " & System.DateTime.Now.ToString("dd/MM/yyyy") & " alle " & System.DateTime.Now.ToString("HH:mm"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills one section's container for a single plant or line in four stages. First it collects
    ''' monthly totals from velvoro_st_ordprz into five month-keyed hashtables and a sorted list of
    ''' gross-scrap ppm. Then it resolves the work centre, ranks yearly defect totals from
    ''' velvoro_st_difprz, and finally adds the month table plus a row with the trend chart, defect
    ''' pie and percentage table. Any exception skips the remaining stages and is only logged.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal AnnoSel As Integer, ByVal ImpiantoSel As String, ByVal LineaSel As String)
        Try
            '----------- STILI
            Dim styleTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0!), Siberix.Graphics.Brushes.Black)

            Dim FunzioniOrdini As PWKernel.FunzioniOrdiniProduzione
            Dim FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
            FunzioniOrdini = New PWKernel.FunzioniOrdiniProduzione(Login)
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

            'INIZIALIZZO LE HASH CHE CONTERRANNO I DATI PER LE CELLE DELLA TABELLA ANNUALE
            Dim HashQuantitaProd As Hashtable, HashQuantitaControllata As Hashtable, HashQuantitaScarti As Hashtable, HashQuantitaRecuperati As Hashtable, HashQuantitaNonRecuperati As Hashtable
            HashQuantitaProd = New Hashtable
            HashQuantitaControllata = New Hashtable
            HashQuantitaScarti = New Hashtable
            HashQuantitaRecuperati = New Hashtable
            HashQuantitaNonRecuperati = New Hashtable

            'INIZIALIZZO I DATI PER IL GRAFICO DEI SCARTI LORDI ANNUALI
            Dim MinValScartiLordi As Decimal = 0, MaxValScartiLordi As Decimal = 0
            ' Keyed by month number, so the trend chart can look up months 1 to 12 directly. The
            ' values are the ppm figures computed in the loop below.
            Dim HashScartiLordiAnno As New SortedList

            '------------------ INIZIALIZZAZIONE VARIABILI CENTRO DI LAVORO
            Dim CentroDiLavoroProdotto As String = ""

            Dim SelectSQL As String
            SelectSQL = ""

            'imposto i criteri di ricerca 
            Dim DatePartMese As String = Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.SmallDateFormat, TelnoVan.TelnoVan.DatePart.Month)

            '------------------------------

            'filtro in base a se  quando ho un impianto o una linea
            If If(ImpiantoSel, "").Trim <> "" Then
                ' Plant mode groups by work centre, year and month. With one centre and one year
                ' in the filter, each month comes back in at most one row, which the Hashtable.Add
                ' calls below require.
                SelectSQL = "SELECT CENTRODILAVORO,ANNO," & DatePartMese & " AS MESE,"
                SelectSQL &= " SUM(QUANTITAPRODOTTA) as QUANTITAPRODOTTA,SUM(QUANTITACONTROLLATA) as QUANTITACONTROLLATA,SUM(QUANTITASCARTI) as QUANTITASCARTI,SUM(QUANTITARECUPERATA) as QUANTITARECUPERATA,SUM(QUANTITANONRECUPERATA) as QUANTITANONRECUPERATA"
                ' AnnoSel is an Integer, so concatenating it into the SQL can only produce digits.
                ' The plant or line code goes through the ? parameter instead.
                SelectSQL &= " FROM velvoro_st_ordprz WHERE ANNO=" & AnnoSel
                'controllo il centro di lavoro
                SelectSQL &= " AND CENTRODILAVORO=?"
                SelectSQL &= " GROUP BY CENTRODILAVORO,ANNO," & DatePartMese
                SelectSQL &= " ORDER BY ANNO," & DatePartMese
            Else
                ' Line mode selects an empty CENTRODILAVORO literal, so the reader loop can read
                ' that column in both modes without a missing-column error.
                SelectSQL = "SELECT LINEAPRODUZIONE,ANNO," & DatePartMese & " AS MESE, '' AS CENTRODILAVORO,"
                SelectSQL &= " SUM(QUANTITAPRODOTTA) as QUANTITAPRODOTTA,SUM(QUANTITACONTROLLATA) as QUANTITACONTROLLATA,SUM(QUANTITASCARTI) as QUANTITASCARTI,SUM(QUANTITARECUPERATA) as QUANTITARECUPERATA,SUM(QUANTITANONRECUPERATA) as QUANTITANONRECUPERATA"
                SelectSQL &= " FROM velvoro_st_ordprz WHERE ANNO=" & AnnoSel
                'controllo la linea di lavoro
                SelectSQL &= " AND LINEAPRODUZIONE =?"
                SelectSQL &= " GROUP BY LINEAPRODUZIONE,ANNO," & DatePartMese
                SelectSQL &= " ORDER BY ANNO," & DatePartMese
            End If

            Dim DataAdapter As New System.Data.Odbc.OdbcDataAdapter(SelectSQL, DBData)
            ' ODBC binds ? markers by position, so the name given here is not matched against the
            ' SQL. The single value is the plant code when one is set, otherwise the line code,
            ' with Nothing turned into an empty string.
            DataAdapter.SelectCommand.Parameters.AddWithValue("@Filtro", If(If(ImpiantoSel, "").Trim <> "", ImpiantoSel, If(LineaSel, "")))
            Dim DataSource As New System.Data.DataTable
            DataAdapter.Fill(DataSource)
            ' The DataTable is filled completely and then read through an in-memory reader. The
            ' connection is therefore not held by an open reader while the defect query and the
            ' lookups below reuse it.
            Dim Rec As System.Data.IDataReader = DataSource.CreateDataReader

            While Rec.Read
                ' MESE is parsed as an integer so its keys match the I = 1 To 12 loops in the
                ' table builders. A repeated month makes Hashtable.Add throw, which ends this
                ' method through its Catch and leaves the container empty.
                HashQuantitaProd.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITAPRODOTTA"))
                HashQuantitaControllata.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITACONTROLLATA"))
                HashQuantitaScarti.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITASCARTI"))
                HashQuantitaRecuperati.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITARECUPERATA"))
                HashQuantitaNonRecuperati.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITANONRECUPERATA"))

                'calcolo il valore degli scarti lordi e aggiungo alla hash
                Dim ValoreScartiLordo As Decimal = If(CDec(Rec("QUANTITAPRODOTTA")) <> 0, Rec("QUANTITASCARTI") / Rec("QUANTITAPRODOTTA") * 1000000, 0)
                HashScartiLordiAnno.Add(Integer.Parse(Rec("MESE")), ValoreScartiLordo)

                'verifico se è il massimo o il minore
                If MinValScartiLordi = 0 Then
                    MinValScartiLordi = ValoreScartiLordo
                End If
                If ValoreScartiLordo < MinValScartiLordi Then
                    MinValScartiLordi = ValoreScartiLordo
                End If
                If ValoreScartiLordo > MaxValScartiLordi Then
                    MaxValScartiLordi = ValoreScartiLordo
                End If


                'recupero il centro di lavoro
                If CentroDiLavoroProdotto = "" Then
                    CentroDiLavoroProdotto = Rec("CENTRODILAVORO")
                End If
            End While
            Rec.Close()
            'metto due min e due max in piu per il grafico
            If MinValScartiLordi > 500 Then
                MinValScartiLordi -= 500
            End If
            MaxValScartiLordi += 500

            'RECUPERO I DATI RELATIVI AL CENTRO DI LAVORO
            Dim CentroDiLavoro As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione
            CentroDiLavoro = Nothing
            ' A plant selection must resolve to a record with a non-blank Codice. Otherwise
            ' er_RecuperaCentroDiLavoro is raised and caught by this method's own Catch, so no
            ' table or chart is added for the section. The resolved centre's Controllo flag later
            ' decides whether the controlled-quantity row is printed.
            If If(ImpiantoSel, "").Trim <> "" Then
                CentroDiLavoro = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, ImpiantoSel)
                If If(CentroDiLavoro.Codice, "").Trim = "" Then
                    Throw New Exception("er_RecuperaCentroDiLavoro")
                End If

            ElseIf If(CentroDiLavoroProdotto, "").Trim <> "" Then
                CentroDiLavoro = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, CentroDiLavoroProdotto)
                If If(CentroDiLavoro.Codice, "").Trim = "" Then
                    Throw New Exception("er_RecuperaCentroDiLavoro")
                End If
            End If

            '------------------ DATI PER TOP DIFETTI
            Dim TotaleDifettiAnno As Decimal = 0
            Dim ContaRemapRecord As Integer = 0
            Dim Difetto1 As String = "", ValDifetto1 As Decimal = 0
            Dim Difetto2 As String = "", ValDifetto2 As Decimal = 0
            Dim Difetto3 As String = "", ValDifetto3 As Decimal = 0
            Dim Difetto4 As String = "", ValDifetto4 As Decimal = 0
            Dim Difetto5 As String = "", ValDifetto5 As Decimal = 0
            Dim Difetto6 As String = "", ValDifetto6 As Decimal = 0
            Dim Difetto7 As String = "", ValDifetto7 As Decimal = 0
            Dim AltriDifetti As String = "", ValAltriDifetti As Decimal = 0

            If If(ImpiantoSel, "").Trim <> "" Then
                SelectSQL = "SELECT CODICEDIFETTO,DESCRIZIONEDIFETTO,SUM(QUANTITA)AS QUANTITA,SUM(QUANTITANONRECUPERATA)as QUANTITANONRECUPERATA"
                SelectSQL &= " FROM velvoro_st_difprz WHERE ANNO=" & AnnoSel
                'controllo il centro di lavoro
                SelectSQL &= " AND CENTRODILAVORO=?"
                SelectSQL &= " GROUP BY CODICEDIFETTO,DESCRIZIONEDIFETTO"
                ' The descending ORDER BY is what makes slot 1 the largest defect. Both the pie
                ' chart and the percentage table depend on that order.
                SelectSQL &= " ORDER BY SUM(QUANTITA) DESC"
            Else
                SelectSQL = "SELECT CODICEDIFETTO,DESCRIZIONEDIFETTO,SUM(QUANTITA)AS QUANTITA,SUM(QUANTITANONRECUPERATA)as QUANTITANONRECUPERATA"
                SelectSQL &= " FROM velvoro_st_difprz WHERE ANNO=" & AnnoSel
                'controllo la linea di lavoro
                SelectSQL &= " AND LINEAPRODUZIONE =?"
                SelectSQL &= " GROUP BY CODICEDIFETTO,DESCRIZIONEDIFETTO"
                SelectSQL &= " ORDER BY SUM(QUANTITA) DESC"
            End If

            DataAdapter = New System.Data.Odbc.OdbcDataAdapter(SelectSQL, DBData)
            DataAdapter.SelectCommand.Parameters.AddWithValue("@Filtro", If(If(ImpiantoSel, "").Trim <> "", ImpiantoSel, If(LineaSel, "")))
            DataSource = New System.Data.DataTable
            DataAdapter.Fill(DataSource)
            Rec = DataSource.CreateDataReader

            While Rec.Read
                ' ContaRemapRecord counts rows already read: rows 0 to 6 fill the named slots and
                ' every later row adds to ValAltriDifetti. With ten defects of 40, 25, 10, 8, 6,
                ' 5, 3, 2, 1 and 1, Altri gets 2+1+1 = 4 and TotaleDifettiAnno reaches 101.
                Select Case ContaRemapRecord
                    Case 0
                        ' Slashes are removed from each description before it becomes a pie label
                        ' and a row of the percentage table.
                        Difetto1 = Rec("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
                        ValDifetto1 = Rec("QUANTITA")
                    Case 1
                        Difetto2 = Rec("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
                        ValDifetto2 = Rec("QUANTITA")
                    Case 2
                        Difetto3 = Rec("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
                        ValDifetto3 = Rec("QUANTITA")
                    Case 3
                        Difetto4 = Rec("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
                        ValDifetto4 = Rec("QUANTITA")
                    Case 4
                        Difetto5 = Rec("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
                        ValDifetto5 = Rec("QUANTITA")
                    Case 5
                        Difetto6 = Rec("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
                        ValDifetto6 = Rec("QUANTITA")
                    Case 6
                        Difetto7 = Rec("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
                        ValDifetto7 = Rec("QUANTITA")
                    Case Else
                        AltriDifetti = "Altri"
                        ValAltriDifetti += Rec("QUANTITA")
                End Select

                ' The total counts every row, including those folded into Altri, so the
                ' percentages computed later are shares of all defects for the year.
                TotaleDifettiAnno += Rec("QUANTITA")
                ContaRemapRecord += 1
            End While
            Rec.Close()

            'REPORT
            Dim Tabella As Siberix.Report.Table.ITable

            '-----------------------------------------------------------
            'STAMPO TABELLA PRINCIPALE DATI
            '-----------------------------------------------------------
            Tabella = Container.AddTable()
            Tabella.Spacings.Top = 70
            Tabella.Spacings.Bottom = 20
            Tabella.Spacings.Horizontal = 20
            Tabella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Header and data rows share the same grid of 16 + 12 x 7 = 100 relative width, so
            ' each month column lines up with its header.
            GeneraReportPDF_Dati_Header(Tabella)
            ' The resolved CentroDiLavoro and the five month tables go to the data-row builder,
            ' which prints the controlled row only when the centre's Controllo flag is set.
            GeneraReportPDF_Dati_Dati(Tabella, CentroDiLavoro, HashQuantitaProd, HashQuantitaControllata, HashQuantitaScarti, HashQuantitaRecuperati, HashQuantitaNonRecuperati)

            '-----------------------------------------------------------
            'DATI GRAFICI
            '-----------------------------------------------------------
            Tabella = Container.AddTable()
            Tabella.Spacings.Top = 70
            Tabella.Spacings.Horizontal = 20

            Dim rigaImmagine As Siberix.Report.Table.IRow
            rigaImmagine = Tabella.AddRow

            Dim cellaImmagine As Siberix.Report.Table.ICell

            '-----------GRAFICO ANNUALE DEL SCARTO LORDO PERCENTUALE
            cellaImmagine = rigaImmagine.AddCell
            ' Relative widths 55 + 28 + 17 = 100 split the row among the trend chart, the pie and
            ' the percentage table.
            cellaImmagine.Width = New Siberix.Report.RelativeWidth(55)
            ' The chart helper writes a PNG and returns its path. An empty path from a failed
            ' chart makes Image.FromFile throw here, so the pie and the percentage table are not
            ' added either.
            Dim RecuperoPathImg As String = GeneraDocumentoPDF_Dati_Grafico1(LineaSel, HashScartiLordiAnno, MinValScartiLordi, MaxValScartiLordi)

            'creo immagine e la salvo
            Dim OldImg As Image = Image.FromFile(RecuperoPathImg)
            ' The PNG is redrawn at its own 580x300 size into a new bitmap with the same pixel
            ' format. This gives an in-memory copy that no longer depends on the file, so the file
            ' can be deleted right after.
            Dim NewImg As Image = New Bitmap(580, 300, OldImg.PixelFormat)
            Dim gr As Graphics = Graphics.FromImage(NewImg)
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            gr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            gr.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

            Dim r As New Rectangle(0, 0, 580, 300)
            gr.DrawImage(OldImg, r)
            ' Image.FromFile keeps the PNG locked until the image is disposed. Disposing it here
            ' lets the chart file be removed once it has been copied.
            OldImg.Dispose()
            System.IO.File.Delete(RecuperoPathImg)

            Dim imageGR As Siberix.Graphics.Image
            imageGR = New Siberix.Graphics.Image(NewImg)
            imageGR.Preferences.Compressor = New Siberix.Graphics.Image.Compressors.FlateCompressor
            cellaImmagine.AddImage(imageGR)

            '-----------GRAFICO PER TOP DIFETTI
            cellaImmagine = rigaImmagine.AddCell
            cellaImmagine.Width = New Siberix.Report.RelativeWidth(28)
            ' The pie receives all eight slots in ranking order, including empty ones. The same
            ' values are passed to the percentage table below.
            RecuperoPathImg = GeneraDocumentoPDF_Dati_Grafico2(LineaSel, Difetto1, ValDifetto1, Difetto2, ValDifetto2, Difetto3, ValDifetto3, Difetto4, ValDifetto4, Difetto5, ValDifetto5, Difetto6, ValDifetto6, Difetto7, ValDifetto7, AltriDifetti, ValAltriDifetti)

            'creo immagine e la salvo
            OldImg = Image.FromFile(RecuperoPathImg)
            ' Same copy-then-delete pattern as the trend chart, at the pie's 300x300 size.
            NewImg = New Bitmap(300, 300, OldImg.PixelFormat)
            gr = Graphics.FromImage(NewImg)
            gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            gr.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            gr.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

            r = New Rectangle(0, 0, 300, 300)
            gr.DrawImage(OldImg, r)
            OldImg.Dispose()
            System.IO.File.Delete(RecuperoPathImg)

            imageGR = New Siberix.Graphics.Image(NewImg)
            imageGR.Preferences.Compressor = New Siberix.Graphics.Image.Compressors.FlateCompressor
            cellaImmagine.AddImage(imageGR)

            '-----------PERCENTUALI DIFETTI
            cellaImmagine = rigaImmagine.AddCell
            cellaImmagine.Width = New Siberix.Report.RelativeWidth(17)
            ' The percentages divide by TotaleDifettiAnno, the sum over every defect row, not only
            ' over the seven named slots.
            GeneraDocumentoPDF_Dati_PercentualiDifetti(cellaImmagine, Difetto1, ValDifetto1, Difetto2, ValDifetto2, Difetto3, ValDifetto3, Difetto4, ValDifetto4, Difetto5, ValDifetto5, Difetto6, ValDifetto6, Difetto7, ValDifetto7, AltriDifetti, ValAltriDifetti, TotaleDifettiAnno)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the fixed-height (20) header row: a blank 16-width label cell with a left border, then
    ''' twelve 7-width cells named gennaio to dicembre. All cells use the same background brush and
    ''' bold 10-point navy text. Its widths must stay in step with the data rows so the columns
    ''' align.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_Header(ByRef Table As Siberix.Report.Table.ITable)
        Try
            Dim sbGrigio As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(Color.Bisque))
            Dim styleTestoIntestazione As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10.0!, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Navy)

            Dim rigaIntestazione As Siberix.Report.Table.IRow
            rigaIntestazione = Table.AddRow
            rigaIntestazione.Height = New Siberix.Report.FixedHeight(20)

            Dim cellaIntestazione As Siberix.Report.Table.ICell
            cellaIntestazione = rigaIntestazione.AddCell
            cellaIntestazione.Width = New Siberix.Report.RelativeWidth(16)
            cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
            cellaIntestazione.Paddings.Vertical = 1
            cellaIntestazione.Paddings.Horizontal = 5
            cellaIntestazione.Background.Brush = sbGrigio

            Dim textIntestazione As Siberix.Report.Text.IText
            textIntestazione = cellaIntestazione.AddText()
            textIntestazione.Style = styleTestoIntestazione
            textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
            textIntestazione.AddContent(" ")

            ' The loop index doubles as the month number 1 to 12, the same key the month
            ' hashtables use, so header position and data column always match.
            For I = 1 To 12
                cellaIntestazione = rigaIntestazione.AddCell
                cellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
                cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
                cellaIntestazione.Background.Brush = sbGrigio
                cellaIntestazione.Paddings.Vertical = 1
                cellaIntestazione.Paddings.Horizontal = 2
                cellaIntestazione.Background.Brush = sbGrigio

                textIntestazione = cellaIntestazione.AddText()
                textIntestazione.Style = styleTestoIntestazione
                textIntestazione.Alignment = Siberix.Report.TextAlignment.Center
                Select Case I
                    Case 1
                        textIntestazione.AddContent("gennaio")
                    Case 2
                        textIntestazione.AddContent("febbraio")
                    Case 3
                        textIntestazione.AddContent("marzo")
                    Case 4
                        textIntestazione.AddContent("aprile")
                    Case 5
                        textIntestazione.AddContent("maggio")
                    Case 6
                        textIntestazione.AddContent("giugno")
                    Case 7
                        textIntestazione.AddContent("luglio")
                    Case 8
                        textIntestazione.AddContent("agosto")
                    Case 9
                        textIntestazione.AddContent("settembre")
                    Case 10
                        textIntestazione.AddContent("ottobre")
                    Case 11
                        textIntestazione.AddContent("novembre")
                    Case 12
                        textIntestazione.AddContent("dicembre")
                End Select
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the data rows under the month header, each with one label cell plus twelve month cells.
    ''' Quantities print with N0 grouping, ppm rows divide by that month's production, and PROG rows
    ''' accumulate from January. Months without a value show a single space, so every row still has
    ''' thirteen cells.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_Dati(ByRef Table As Siberix.Report.Table.ITable, ByVal Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione, ByVal HashQuantitaProd As Hashtable, ByVal HashQuantitaControllata As Hashtable, ByVal HashQuantitaScarti As Hashtable, ByVal HashQuantitaRecuperati As Hashtable, ByVal HashQuantitaNonRecuperati As Hashtable)
        Try
            Dim styleTestoTitoloTabella As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10.0!), Siberix.Graphics.Brushes.Navy)
            Dim styleTestoTitoloRiga As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0!), Siberix.Graphics.Brushes.Navy)
            Dim styleTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0!), Siberix.Graphics.Brushes.Black)

            '----------------------------- RIGA QUANTITA PRODOTTA
            Dim rigaIntestazione As Siberix.Report.Table.IRow
            rigaIntestazione = Table.AddRow

            Dim cellaIntestazione As Siberix.Report.Table.ICell
            cellaIntestazione = rigaIntestazione.AddCell
            cellaIntestazione.Width = New Siberix.Report.RelativeWidth(16)
            cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
            cellaIntestazione.Paddings.Vertical = 1
            cellaIntestazione.Paddings.Horizontal = 5

            Dim textIntestazione As Siberix.Report.Text.IText
            textIntestazione = cellaIntestazione.AddText()
            textIntestazione.Style = styleTestoTitoloTabella
            textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
            textIntestazione.AddContent("Q.TA' PRODOTTA:")

            For I = 1 To 12
                cellaIntestazione = rigaIntestazione.AddCell
                cellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
                cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
                cellaIntestazione.Paddings.Vertical = 1
                cellaIntestazione.Paddings.Horizontal = 5

                textIntestazione = cellaIntestazione.AddText()
                textIntestazione.Style = styleTesto
                textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                ' A month is shown only when it exists and is positive. Hashtable values are
                ' Objects, so the comparison and Decimal.Parse run through late binding on the
                ' database value.
                If HashQuantitaProd.ContainsKey(I) = True AndAlso HashQuantitaProd(I) > 0 Then
                    textIntestazione.AddContent(Decimal.Parse(HashQuantitaProd(I)).ToString("N0"))
                Else
                    textIntestazione.AddContent(" ")
                End If
            Next

            '----------------------------- RIGA CONTROLLATA
            If Impianto.Controllo Then
                rigaIntestazione = Table.AddRow

                cellaIntestazione = rigaIntestazione.AddCell
                cellaIntestazione.Width = New Siberix.Report.RelativeWidth(16)
                cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
                cellaIntestazione.Paddings.Vertical = 1
                cellaIntestazione.Paddings.Horizontal = 5

                textIntestazione = cellaIntestazione.AddText()
                textIntestazione.Style = styleTestoTitoloTabella
                textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
                textIntestazione.AddContent("Q.TA' CONTROLLATA:")

                For I = 1 To 12
                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 5

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                    If HashQuantitaControllata.ContainsKey(I) = True AndAlso HashQuantitaControllata(I) > 0 Then
                        textIntestazione.AddContent(Decimal.Parse(HashQuantitaControllata(I)).ToString("N0"))
                    Else
                        textIntestazione.AddContent(" ")
                    End If
                Next
            End If

            '----------------------------- RIGA SCARTO LORDO
            rigaIntestazione = Table.AddRow

            cellaIntestazione = rigaIntestazione.AddCell
            cellaIntestazione.Width = New Siberix.Report.RelativeWidth(16)
            cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
            cellaIntestazione.Paddings.Vertical = 1
            cellaIntestazione.Paddings.Horizontal = 5

            textIntestazione = cellaIntestazione.AddText()
            textIntestazione.Style = styleTestoTitoloTabella
            textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
            textIntestazione.AddContent("Q.TA' SCARTO LORDO:")

            For I = 1 To 12
                cellaIntestazione = rigaIntestazione.AddCell
                cellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
                cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
                cellaIntestazione.Paddings.Vertical = 1
                cellaIntestazione.Paddings.Horizontal = 5

                textIntestazione = cellaIntestazione.AddText()
                textIntestazione.Style = styleTesto
                textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                ' Gross scrap quantity per month as summed by the query. Zero or missing months
                ' are left blank rather than printed as 0.
                If HashQuantitaScarti.ContainsKey(I) AndAlso HashQuantitaScarti(I) > 0 Then
                    textIntestazione.AddContent(Decimal.Parse(HashQuantitaScarti(I)).ToString("N0"))
                Else
                    textIntestazione.AddContent(" ")
                End If
            Next

            '----------------------------- RIGA SCARTO LORDO PPM
            rigaIntestazione = Table.AddRow

            cellaIntestazione = rigaIntestazione.AddCell
            cellaIntestazione.Width = New Siberix.Report.RelativeWidth(16)
            cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
            cellaIntestazione.Paddings.Vertical = 1
            cellaIntestazione.Paddings.Horizontal = 5

            textIntestazione = cellaIntestazione.AddText()
            textIntestazione.Style = styleTestoTitoloTabella
            textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
            textIntestazione.AddContent("SCARTO LORDO (ppm):")

            For I = 1 To 12
                cellaIntestazione = rigaIntestazione.AddCell
                cellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
                cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
                cellaIntestazione.Paddings.Vertical = 1
                cellaIntestazione.Paddings.Horizontal = 5

                textIntestazione = cellaIntestazione.AddText()
                textIntestazione.Style = styleTesto
                textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                ' Reading HashQuantitaProd(I) after checking only the scrap table works because
                ' both were filled with the same month keys. For example, 120 scrapped out of
                ' 40,000 produced prints 3,000.
                If HashQuantitaScarti.ContainsKey(I) AndAlso HashQuantitaScarti(I) > 0 AndAlso HashQuantitaProd(I) <> 0 Then
                    textIntestazione.AddContent(Decimal.Parse(HashQuantitaScarti(I) / HashQuantitaProd(I) * 1000000).ToString("N0"))
                Else
                    textIntestazione.AddContent(" ")
                End If
            Next

            '----------------------------- RIGA SCARTO LORDO PPM Progressivo
            rigaIntestazione = Table.AddRow

            cellaIntestazione = rigaIntestazione.AddCell
            cellaIntestazione.Width = New Siberix.Report.RelativeWidth(16)
            cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
            cellaIntestazione.Paddings.Vertical = 1
            cellaIntestazione.Paddings.Horizontal = 5

            textIntestazione = cellaIntestazione.AddText()
            textIntestazione.Style = styleTestoTitoloRiga
            textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
            textIntestazione.AddContent("SCARTO LORDO PROG (ppm):")

            Dim valSLprog As Decimal = 0
            Dim valProdProg As Decimal = 0
            ' Running totals from January. A month missing from the tables reads as Nothing, which
            ' the late-bound addition treats as zero. With Jan 30 of 10,000 and Feb 15 of 20,000,
            ' the February cell shows (30+15) / (10,000+20,000) * 1,000,000 = 1,500.
            For I = 1 To 12
                'qua sommo la proprieta e aggiungo la cellas
                valSLprog += HashQuantitaScarti(I)
                valProdProg += HashQuantitaProd(I)

                cellaIntestazione = rigaIntestazione.AddCell
                cellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
                cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
                cellaIntestazione.Paddings.Vertical = 1
                cellaIntestazione.Paddings.Horizontal = 5

                textIntestazione = cellaIntestazione.AddText()
                textIntestazione.Style = styleTesto
                textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                ' Tests the cumulative values, so once any scrap and production have accumulated,
                ' every later month gets a figure even if it had none of its own.
                If valSLprog > 0 AndAlso valProdProg > 0 Then
                    textIntestazione.AddContent(Decimal.Parse(valSLprog / valProdProg * 1000000).ToString("N0"))
                Else
                    textIntestazione.AddContent(" ")
                End If
            Next

            '----------------------------- RIGA SCARTO NETTO
            rigaIntestazione = Table.AddRow

            cellaIntestazione = rigaIntestazione.AddCell
            cellaIntestazione.Width = New Siberix.Report.RelativeWidth(16)
            cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
            cellaIntestazione.Paddings.Vertical = 1
            cellaIntestazione.Paddings.Horizontal = 5

            textIntestazione = cellaIntestazione.AddText()
            textIntestazione.Style = styleTestoTitoloTabella
            textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
            ' Net scrap is the QUANTITANONRECUPERATA total, the part of scrap counted as not
            ' recovered. The recovered quantities are collected but not printed in this table.
            textIntestazione.AddContent("Q.TA' SCARTO NETTO:")

            For I = 1 To 12
                cellaIntestazione = rigaIntestazione.AddCell
                cellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
                cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
                cellaIntestazione.Paddings.Vertical = 1
                cellaIntestazione.Paddings.Horizontal = 5

                textIntestazione = cellaIntestazione.AddText()
                textIntestazione.Style = styleTesto
                textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                If HashQuantitaNonRecuperati.ContainsKey(I) AndAlso HashQuantitaNonRecuperati(I) > 0 Then
                    textIntestazione.AddContent(Decimal.Parse(HashQuantitaNonRecuperati(I)).ToString("N0"))
                Else
                    textIntestazione.AddContent(" ")
                End If
            Next

            '----------------------------- RIGA SCARTO NETTO IN PPM
            rigaIntestazione = Table.AddRow

            cellaIntestazione = rigaIntestazione.AddCell
            cellaIntestazione.Width = New Siberix.Report.RelativeWidth(16)
            cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
            cellaIntestazione.Paddings.Vertical = 1
            cellaIntestazione.Paddings.Horizontal = 5

            textIntestazione = cellaIntestazione.AddText()
            textIntestazione.Style = styleTestoTitoloTabella
            textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
            textIntestazione.AddContent("SCARTO NETTO (ppm):")

            For I = 1 To 12
                cellaIntestazione = rigaIntestazione.AddCell
                cellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
                cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
                cellaIntestazione.Paddings.Vertical = 1
                cellaIntestazione.Paddings.Horizontal = 5

                textIntestazione = cellaIntestazione.AddText()
                textIntestazione.Style = styleTesto
                textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                ' Same per-month ppm rule as the gross row, using the non-recovered quantity: 40
                ' of 40,000 prints 1,000.
                If HashQuantitaNonRecuperati.ContainsKey(I) AndAlso HashQuantitaNonRecuperati(I) > 0 AndAlso HashQuantitaProd(I) <> 0 Then
                    textIntestazione.AddContent(Decimal.Parse(HashQuantitaNonRecuperati(I) / HashQuantitaProd(I) * 1000000).ToString("N0"))
                Else
                    textIntestazione.AddContent(" ")
                End If
            Next

            '----------------------------- RIGA SCARTO NETTO IN PPM in progressivo
            rigaIntestazione = Table.AddRow

            cellaIntestazione = rigaIntestazione.AddCell
            cellaIntestazione.Width = New Siberix.Report.RelativeWidth(16)
            cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
            cellaIntestazione.Paddings.Vertical = 1
            cellaIntestazione.Paddings.Horizontal = 5

            textIntestazione = cellaIntestazione.AddText()
            textIntestazione.Style = styleTestoTitoloRiga
            textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
            textIntestazione.AddContent("SCARTO NETTO PROG (ppm):")

            Dim valSNprog As Decimal = 0
            Dim valProdProg2 As Decimal = 0
            For I = 1 To 12
                'qua sommo la proprieta e aggiungo la cellas
                valSNprog += HashQuantitaNonRecuperati(I)
                valProdProg2 += HashQuantitaProd(I)

                cellaIntestazione = rigaIntestazione.AddCell
                cellaIntestazione.Width = New Siberix.Report.RelativeWidth(7)
                cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Alignment.Vertical = Siberix.Report.Alignment.MiddleInside
                cellaIntestazione.Paddings.Vertical = 1
                cellaIntestazione.Paddings.Horizontal = 5

                textIntestazione = cellaIntestazione.AddText()
                textIntestazione.Style = styleTesto
                textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                ' Unlike the gross progressive row, a cell is printed only for months that have
                ' positive net scrap of their own, though the value is cumulative. With Jan 10 of
                ' 10,000, Feb none with 5,000 produced and Mar 5 of 5,000, February stays blank
                ' and March shows (10+5) / 20,000 * 1,000,000 = 750.
                If HashQuantitaNonRecuperati.ContainsKey(I) AndAlso HashQuantitaNonRecuperati(I) > 0 Then
                    textIntestazione.AddContent(Decimal.Parse(valSNprog / valProdProg2 * 1000000).ToString("N0"))
                Else
                    textIntestazione.AddContent(" ")
                End If
            Next


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Renders a 580x300 line chart of monthly gross ppm against a flat 3,000 ppm target and saves
    ''' it as a PNG in the Generic folder. It returns the file path, or an empty string after
    ''' logging. The caller reads the file and deletes it.
    ''' </summary>
    Private Function GeneraDocumentoPDF_Dati_Grafico1(ByVal LineaSel As String, ByVal HashScartiLordiAnno As SortedList, ByVal MinValScartiLordi As Decimal, ByVal MaxValScartiLordi As Decimal) As String
        Try
            Dim cht As New System.Web.UI.DataVisualization.Charting.Chart()
            cht.Width = 580
            cht.Height = 300
            cht.ID = "Chart"

            'AGGIUNGO LE SERIE DA VISUALIZZARE
            Dim chartSeriesA As New System.Web.UI.DataVisualization.Charting.Series()
            chartSeriesA.ChartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.Line
            chartSeriesA.Name = "scarto lordo " & Date.Now.Year
            chartSeriesA.XValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.String
            chartSeriesA.YValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.Double

            chartSeriesA.Color = Drawing.Color.Blue
            '-----------------------

            'AGGIUNGO LE SERIE DA VISUALIZZARE
            Dim chartSeriesB As New System.Web.UI.DataVisualization.Charting.Series()
            chartSeriesB.ChartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.Line
            chartSeriesB.Name = "targhet 3000 (ppm)"
            chartSeriesB.XValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.String
            chartSeriesB.YValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.Double

            chartSeriesB.Color = Drawing.Color.Red
            '-----------------------

            '---- AGGIUNGO I DATI PER LE SERIE
            Dim point As System.Web.UI.DataVisualization.Charting.DataPoint
            ' The target series gets a point for every month and carries the month names as axis
            ' labels. The data series needs no labels of its own.
            For I As Integer = 1 To 12
                '=========== TARGHET
                point = New System.Web.UI.DataVisualization.Charting.DataPoint()
                point.SetValueXY(I, 3000)
                Select Case I
                    Case 1
                        point.AxisLabel = "gennaio"
                    Case 2
                        point.AxisLabel = "febbraio"
                    Case 3
                        point.AxisLabel = "marzo"
                    Case 4
                        point.AxisLabel = "aprile"
                    Case 5
                        point.AxisLabel = "maggio"
                    Case 6
                        point.AxisLabel = "giugno"
                    Case 7
                        point.AxisLabel = "luglio"
                    Case 8
                        point.AxisLabel = "agosto"
                    Case 9
                        point.AxisLabel = "settembre"
                    Case 10
                        point.AxisLabel = "ottobre"
                    Case 11
                        point.AxisLabel = "novembre"
                    Case 12
                        point.AxisLabel = "dicembre"
                End Select
                chartSeriesB.Points.Add(point)

                ' Data points exist only for months present in the list, so the line joins the
                ' months it has instead of dropping to zero for missing ones.
                If HashScartiLordiAnno.ContainsKey(I) Then
                    '=========== DATI 
                    point = New System.Web.UI.DataVisualization.Charting.DataPoint()
                    point.SetValueXY(I, Decimal.Parse(HashScartiLordiAnno(I)))
                    chartSeriesA.Points.Add(point)
                End If

            Next

            cht.Series.Add(chartSeriesA)
            cht.Series.Add(chartSeriesB)

            'formattazione grafico
            cht.BorderlineColor = Drawing.Color.Black
            cht.BorderlineDashStyle = System.Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
            cht.BorderlineWidth = 1

            '---- TOLGO IL VALORE MINIMO IN MODO DA AVERE SEMPRE IL VALORE SULLO ZERO
            MinValScartiLordi = 0
            Dim ca As System.Web.UI.DataVisualization.Charting.ChartArea
            ca = New System.Web.UI.DataVisualization.Charting.ChartArea()
            ' The Y step starts as a tenth of the range, rounded. Since the range runs from zero
            ' to the padded maximum, a maximum of 3,000 gives a starting step of 300.
            Dim strIntervalloY As String = CStr(Integer.Parse(CStr(Math.Round((MaxValScartiLordi - MinValScartiLordi) / 10))))
            Dim strZeri As String = ""
            Dim firstChar As Boolean = True
            ' Rounds the step up by its leading digit: the first digit is increased by one and
            ' every later digit is written as 0. So 300 and 347 both become 400, and a leading 9
            ' carries into an extra digit, turning 947 into 1000.
            For Each singleChar In strIntervalloY
                Dim valoreChar As Integer = 0
                If firstChar Then
                    valoreChar = Integer.Parse(singleChar) + 1
                    firstChar = False
                End If

                strZeri &= valoreChar
            Next

            ca.AxisY.MajorGrid.LineColor = Drawing.Color.LightGray
            ca.AxisY.MajorGrid.LineDashStyle = System.Web.UI.DataVisualization.Charting.ChartDashStyle.Solid

            ' The axis maximum is one rounded step above the padded maximum. strZeri is converted
            ' by late binding, so a maximum of 3,000 with a step of 400 gives 3,400, and grid
            ' lines fall every 400 from zero.
            ca.AxisY.Maximum = MaxValScartiLordi + strZeri
            ca.AxisY.Minimum = 0
            ca.AxisY.IntervalType = System.Web.UI.DataVisualization.Charting.DateTimeIntervalType.Number
            ca.AxisY.Interval = Integer.Parse(strZeri)
            '------------------------

            ca.AxisX.Maximum = 12
            ' The X axis is fixed to months 1 to 12 with one grid line per month, regardless of
            ' how many months have data.
            ca.AxisX.Minimum = 1
            ca.AxisX.IntervalType = System.Web.UI.DataVisualization.Charting.DateTimeIntervalType.Number
            ca.AxisX.Interval = 1
            ca.AxisX.MajorGrid.IntervalOffset = 1
            ca.AxisX.MajorTickMark.IntervalOffset = 1
            ca.AxisX.MajorGrid.LineColor = Drawing.Color.LightGray
            ca.AxisX.MajorGrid.LineDashStyle = System.Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
            ca.AxisX.MajorGrid.LineWidth = 1
            ca.AxisX.IsLabelAutoFit = True
            ca.AxisY.IsLabelAutoFit = True

            cht.ChartAreas.Add(ca)

            ' The PNG name carries the line code and a unique suffix, so each run writes its own
            ' image.
            Dim strFilename As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "ReportScartiProd_" & LineaSel & "_" & Guid.NewGuid().ToString("N") & "_Grafico1.png"
            ' The chart is disposed after saving; only the PNG on disk carries the image to the
            ' caller.
            cht.SaveImage(strFilename, System.Web.UI.DataVisualization.Charting.ChartImageFormat.Png)
            cht.Dispose()

            Return strFilename
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Renders a 300x300 pie of the eight defect slots in ranking order and saves it as a uniquely
    ''' named PNG in the Generic folder. It returns the path, or an empty string after logging; the
    ''' caller deletes the file after copying it.
    ''' </summary>
    Private Function GeneraDocumentoPDF_Dati_Grafico2(ByVal LineaSel As String, ByVal NomeDifetto1 As String, ByVal ValoreDifetto1 As Decimal, ByVal NomeDifetto2 As String, ByVal ValoreDifetto2 As Decimal, ByVal NomeDifetto3 As String, ByVal ValoreDifetto3 As Decimal, ByVal NomeDifetto4 As String, ByVal ValoreDifetto4 As Decimal, ByVal NomeDifetto5 As String, ByVal ValoreDifetto5 As Decimal, ByVal NomeDifetto6 As String, ByVal ValoreDifetto6 As Decimal, ByVal NomeDifetto7 As String, ByVal ValoreDifetto7 As Decimal, ByVal NomeDifetto8 As String, ByVal ValoreDifetto8 As Decimal) As String
        Try
            Dim cht As New System.Web.UI.DataVisualization.Charting.Chart()
            cht.Width = 300
            cht.Height = 300
            cht.ID = "Chart"

            'AGGIUNGO LE SERIE DA VISUALIZZARE
            Dim chartSeriesA As New System.Web.UI.DataVisualization.Charting.Series()
            chartSeriesA.ChartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.Pie
            chartSeriesA.Name = "scarto lordo " & Date.Now.Year
            chartSeriesA.XValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.String
            chartSeriesA.YValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.Double

            chartSeriesA.Color = Drawing.Color.Blue
            '-----------------------

            '---- AGGIUNGO I DATI 
            '=========== DATI 
            Dim point As New System.Web.UI.DataVisualization.Charting.DataPoint()
            point.SetValueY(ValoreDifetto1)
            point.AxisLabel = NomeDifetto1
            chartSeriesA.Points.Add(point)

            point = New System.Web.UI.DataVisualization.Charting.DataPoint()
            point.SetValueY(ValoreDifetto2)
            point.AxisLabel = NomeDifetto2
            chartSeriesA.Points.Add(point)

            point = New System.Web.UI.DataVisualization.Charting.DataPoint()
            point.SetValueY(ValoreDifetto3)
            point.AxisLabel = NomeDifetto3
            chartSeriesA.Points.Add(point)

            point = New System.Web.UI.DataVisualization.Charting.DataPoint()
            point.SetValueY(ValoreDifetto4)
            point.AxisLabel = NomeDifetto4
            chartSeriesA.Points.Add(point)

            point = New System.Web.UI.DataVisualization.Charting.DataPoint()
            point.SetValueY(ValoreDifetto5)
            point.AxisLabel = NomeDifetto5
            chartSeriesA.Points.Add(point)

            point = New System.Web.UI.DataVisualization.Charting.DataPoint()
            point.SetValueY(ValoreDifetto6)
            point.AxisLabel = NomeDifetto6
            chartSeriesA.Points.Add(point)

            point = New System.Web.UI.DataVisualization.Charting.DataPoint()
            point.SetValueY(ValoreDifetto7)
            point.AxisLabel = NomeDifetto7
            chartSeriesA.Points.Add(point)

            point = New System.Web.UI.DataVisualization.Charting.DataPoint()
            point.SetValueY(ValoreDifetto8)
            point.AxisLabel = NomeDifetto8
            chartSeriesA.Points.Add(point)

            cht.Series.Add(chartSeriesA)

            'formattazione grafico
            cht.BorderlineColor = Drawing.Color.Black
            cht.BorderlineDashStyle = System.Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
            cht.BorderlineWidth = 1

            Dim ca As System.Web.UI.DataVisualization.Charting.ChartArea
            ca = New System.Web.UI.DataVisualization.Charting.ChartArea()
            cht.ChartAreas.Add(ca)

            Dim strFilename As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "ReportScartiProd_" & LineaSel & "_" & Guid.NewGuid().ToString("N") & "_Grafico2.png"
            cht.SaveImage(strFilename, System.Web.UI.DataVisualization.Charting.ChartImageFormat.Png)
            cht.Dispose()

            Return strFilename
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Adds inside the given cell a two-column table (72/28 relative widths) listing each defect
    ''' name and its share of the yearly total. Rows follow slot order and skip slots that are
    ''' unnamed or not positive. With values 50, 30 and 20 and a total of 100, the rows read 50.00%,
    ''' 30.00% and 20.00%.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Dati_PercentualiDifetti(ByRef CellPrincipale As Siberix.Report.Table.ICell, ByVal NomeDifetto1 As String, ByVal ValoreDifetto1 As Decimal, ByVal NomeDifetto2 As String, ByVal ValoreDifetto2 As Decimal, ByVal NomeDifetto3 As String, ByVal ValoreDifetto3 As Decimal, ByVal NomeDifetto4 As String, ByVal ValoreDifetto4 As Decimal, ByVal NomeDifetto5 As String, ByVal ValoreDifetto5 As Decimal, ByVal NomeDifetto6 As String, ByVal ValoreDifetto6 As Decimal, ByVal NomeDifetto7 As String, ByVal ValoreDifetto7 As Decimal, ByVal NomeDifetto8 As String, ByVal ValoreDifetto8 As Decimal, ByVal TotValoreDifetti As Decimal)
        Try
            Dim sbGrigio As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(Color.Bisque))
            Dim styleTestoIntestazione As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0!, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Navy)
            Dim styleTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0!), Siberix.Graphics.Brushes.Black)

            ' Slots follow descending totals, so when the first slot is zero or unnamed the whole
            ' table, header included, is left out.
            If (If(NomeDifetto1, "").Trim <> "" AndAlso ValoreDifetto1 > 0) Then
                Dim Tabella As Siberix.Report.Table.ITable
                'INTESTAZIONE
                Tabella = CellPrincipale.AddTable()
                Tabella.Spacings.Left = 5
                Tabella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Dim rigaIntestazione As Siberix.Report.Table.IRow
                rigaIntestazione = Tabella.AddRow
                rigaIntestazione.Height = New Siberix.Report.FixedHeight(20)

                Dim cellaIntestazione As Siberix.Report.Table.ICell
                cellaIntestazione = rigaIntestazione.AddCell
                cellaIntestazione.Width = New Siberix.Report.RelativeWidth(72)
                cellaIntestazione.Background.Brush = sbGrigio
                cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Paddings.Vertical = 1
                cellaIntestazione.Paddings.Horizontal = 5

                Dim textIntestazione As Siberix.Report.Text.IText
                textIntestazione = cellaIntestazione.AddText()
                textIntestazione.Style = styleTestoIntestazione
                textIntestazione.Alignment = Siberix.Report.TextAlignment.Center
                textIntestazione.AddContent("Difetto")

                cellaIntestazione = rigaIntestazione.AddCell
                cellaIntestazione.Width = New Siberix.Report.RelativeWidth(28)
                cellaIntestazione.Background.Brush = sbGrigio
                cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cellaIntestazione.Paddings.Vertical = 1
                cellaIntestazione.Paddings.Horizontal = 1

                textIntestazione = cellaIntestazione.AddText()
                textIntestazione.Style = styleTestoIntestazione
                textIntestazione.Alignment = Siberix.Report.TextAlignment.Center
                textIntestazione.AddContent("Valore %")


                '-------------------------------------------------------------------------------------------------------------
                'RIGA 1
                '-------------------------------------------------------------------------------------------------------------
                If (If(NomeDifetto1, "").Trim <> "" AndAlso ValoreDifetto1 > 0) Then
                    rigaIntestazione = Tabella.AddRow

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(72)
                    cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 5

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
                    textIntestazione.AddContent(NomeDifetto1)

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(28)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 3

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                    ' TotValoreDifetti also counts the rows folded into Altri, so the listed
                    ' shares add up to the whole year when all slots are positive. N2 gives two
                    ' decimals: 25 out of 80 prints 31.25%.
                    textIntestazione.AddContent(((ValoreDifetto1 / TotValoreDifetti) * 100).ToString("N2") & "%")
                End If

                '-------------------------------------------------------------------------------------------------------------
                'RIGA 2
                '-------------------------------------------------------------------------------------------------------------
                If (If(NomeDifetto2, "").Trim <> "" AndAlso ValoreDifetto2 > 0) Then
                    rigaIntestazione = Tabella.AddRow

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(72)
                    cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 5

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
                    textIntestazione.AddContent(NomeDifetto2)

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(28)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 3

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                    textIntestazione.AddContent(((ValoreDifetto2 / TotValoreDifetti) * 100).ToString("N2") & "%")
                End If

                '-------------------------------------------------------------------------------------------------------------
                'RIGA 3
                '-------------------------------------------------------------------------------------------------------------
                If (If(NomeDifetto3, "").Trim <> "" AndAlso ValoreDifetto3 > 0) Then
                    rigaIntestazione = Tabella.AddRow

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(72)
                    cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 5

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
                    textIntestazione.AddContent(NomeDifetto3)

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(28)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 3

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                    textIntestazione.AddContent(((ValoreDifetto3 / TotValoreDifetti) * 100).ToString("N2") & "%")
                End If

                '-------------------------------------------------------------------------------------------------------------
                'RIGA 4
                '-------------------------------------------------------------------------------------------------------------
                If (If(NomeDifetto4, "").Trim <> "" AndAlso ValoreDifetto4 > 0) Then
                    rigaIntestazione = Tabella.AddRow

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(72)
                    cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 5

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
                    textIntestazione.AddContent(NomeDifetto4)

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(28)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 3

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                    textIntestazione.AddContent(((ValoreDifetto4 / TotValoreDifetti) * 100).ToString("N2") & "%")
                End If

                '-------------------------------------------------------------------------------------------------------------
                'RIGA 5
                '-------------------------------------------------------------------------------------------------------------
                If (If(NomeDifetto5, "").Trim <> "" AndAlso ValoreDifetto5 > 0) Then
                    rigaIntestazione = Tabella.AddRow

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(72)
                    cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 5

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
                    textIntestazione.AddContent(NomeDifetto5)

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(28)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 3

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                    textIntestazione.AddContent(((ValoreDifetto5 / TotValoreDifetti) * 100).ToString("N2") & "%")
                End If

                '-------------------------------------------------------------------------------------------------------------
                'RIGA 6
                '-------------------------------------------------------------------------------------------------------------
                If (If(NomeDifetto6, "").Trim <> "" AndAlso ValoreDifetto6 > 0) Then
                    rigaIntestazione = Tabella.AddRow

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(72)
                    cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 5

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
                    textIntestazione.AddContent(NomeDifetto6)

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(28)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 3

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                    textIntestazione.AddContent(((ValoreDifetto6 / TotValoreDifetti) * 100).ToString("N2") & "%")
                End If

                '-------------------------------------------------------------------------------------------------------------
                'RIGA 7
                '-------------------------------------------------------------------------------------------------------------
                If (If(NomeDifetto7, "").Trim <> "" AndAlso ValoreDifetto7 > 0) Then
                    rigaIntestazione = Tabella.AddRow

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(72)
                    cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 5

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
                    textIntestazione.AddContent(NomeDifetto7)

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(28)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 3

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                    textIntestazione.AddContent(((ValoreDifetto7 / TotValoreDifetti) * 100).ToString("N2") & "%")
                End If

                '-------------------------------------------------------------------------------------------------------------
                'RIGA 8
                '-------------------------------------------------------------------------------------------------------------
                If (If(NomeDifetto8, "").Trim <> "" AndAlso ValoreDifetto8 > 0) Then
                    rigaIntestazione = Tabella.AddRow

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(72)
                    cellaIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 5

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Left
                    textIntestazione.AddContent(NomeDifetto8)

                    cellaIntestazione = rigaIntestazione.AddCell
                    cellaIntestazione.Width = New Siberix.Report.RelativeWidth(28)
                    cellaIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    cellaIntestazione.Paddings.Vertical = 1
                    cellaIntestazione.Paddings.Horizontal = 3

                    textIntestazione = cellaIntestazione.AddText()
                    textIntestazione.Style = styleTesto
                    textIntestazione.Alignment = Siberix.Report.TextAlignment.Right
                    textIntestazione.AddContent(((ValoreDifetto8 / TotValoreDifetti) * 100).ToString("N2") & "%")
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Excel entry point. It writes a title row, then, for the plant or for each comma-separated
    ''' line, a spacer row, the production block, another spacer and the per-defect block. Rows go
    ''' into ReportExcelDati as ArrayLists, while ReportExcelCella maps "row/column" keys to cell
    ''' styles. ContaRigheDati is the shared row counter that every helper advances by reference.
    ''' </summary>
    Public Function GeneraReportExcel(ByVal AnnoSel As Integer, ByVal MeseSel As String, ByVal SettimanaSel As String, ByVal GiornoSel As String, ByVal ImpiantoSel As String, ByVal LineaSel As String, ByVal ModoClick As String) As String
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The name is based on the current day in yyyyMMdd form rather than on the selection,
            ' so all exports made on the same day share one path.
            Dim IndirizzoTarget As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") + "ScartiProd_" + System.DateTime.Now.ToString("yyyyMMdd") + ".xls"

            'CREO PER PRIMA COSA L'INTESTAZIONE GENERALE 
            Dim ReportExcelDati As New ArrayList
            Dim ReportExcelCella As New Hashtable
            Dim ContaRigheDati As Integer = 0
            ' The title row comes first and takes row 0; every later block builds on the counter
            ' value it returns.
            GeneraExcel_Intestazione(ReportExcelDati, ReportExcelCella, ContaRigheDati, AnnoSel, MeseSel, SettimanaSel, GiornoSel, ImpiantoSel, ModoClick)

            ' DICHIARO LE VARIABILI PER LE STRETTE RIGHE E CELLE
            Dim ContaCelleDati As Integer = 0
            Dim RigaDati As ArrayList = Nothing
            Dim CellaDati As ExcelMaker.ExcelMaker.CellProperty
            CellaDati = New ExcelMaker.ExcelMaker.CellProperty

            'IMPOSTO LE IMPOSTAZIONI DI BASE PER IL DOCUMENTO EXCEL
            Dim EM As ExcelMaker.ExcelMaker
            Dim ReportExcelCellaAppoggio, ReportExcelCellaGenerale As Hashtable
            Dim ReportExcelCollectionIndici As ArrayList

            '-----------------------------------------------------------------------------------------------------
            'STAMPO I DATI PRODUTTIVI
            '-----------------------------------------------------------------------------------------------------
            Dim strAnnoSel As String

            'qua verifico se sto considerando le linee o gli impianti per poi recuperare gli scarti a seconda degli 
            'impianti il loro centro di controllo
            If If(ImpiantoSel, "").Trim <> "" Then
                ContaCelleDati = 0
                RigaDati = New ArrayList
                CellaDati = New ExcelMaker.ExcelMaker.CellProperty
                CellaDati.CellSpan = 0
                CellaDati.RowSpan = 0
                CellaDati.StyleName = "Style"
                RigaDati.Add(" ")
                ' Each cell's style is registered under a "row/column" key, using zero-based
                ' indexes taken before the increment. A spacer row contributes one blank cell at
                ' column 0. Hashtable.Add rejects repeated keys, so every writer must advance the
                ' row counter after adding its row.
                ReportExcelCella.Add(ContaRigheDati & "/" & ContaCelleDati, CellaDati)
                ContaCelleDati += 1
                ReportExcelDati.Add(RigaDati)
                ContaRigheDati += 1


                ' The helpers take the year as a ByRef String, so it passes through a String
                ' variable and is converted back afterwards.
                strAnnoSel = AnnoSel
                ' MultiLinea is False in plant mode, so the production block starts directly with
                ' the month header row.
                GeneraExcel_DatiProd(ReportExcelDati, ReportExcelCella, ContaRigheDati, DBData, strAnnoSel, MeseSel, SettimanaSel, GiornoSel, ImpiantoSel, LineaSel, ModoClick, False)
                AnnoSel = CInt(strAnnoSel)

                ContaCelleDati = 0
                RigaDati = New ArrayList
                CellaDati = New ExcelMaker.ExcelMaker.CellProperty
                CellaDati.CellSpan = 0
                CellaDati.RowSpan = 0
                CellaDati.StyleName = "Style"
                RigaDati.Add(" ")
                ReportExcelCella.Add(ContaRigheDati & "/" & ContaCelleDati, CellaDati)
                ContaCelleDati += 1
                ReportExcelDati.Add(RigaDati)
                ContaRigheDati += 1

                strAnnoSel = AnnoSel
                GeneraExcel_DatiDettScarti(ReportExcelDati, ReportExcelCella, ContaRigheDati, DBData, strAnnoSel, MeseSel, SettimanaSel, GiornoSel, ImpiantoSel, LineaSel, ModoClick)
                AnnoSel = CInt(strAnnoSel)

            Else
                Dim arrLinee() As String = LineaSel.Split(",")
                ' The per-line title row is written only when more than one line was selected; a
                ' single line gets just the month header.
                Dim MultiLinea As Boolean = arrLinee.Count > 1

                For Each singlaLinea As String In arrLinee

                    ContaCelleDati = 0
                    RigaDati = New ArrayList
                    CellaDati = New ExcelMaker.ExcelMaker.CellProperty
                    CellaDati.CellSpan = 0
                    CellaDati.RowSpan = 0
                    CellaDati.StyleName = "Style"
                    RigaDati.Add(" ")
                    ReportExcelCella.Add(ContaRigheDati & "/" & ContaCelleDati, CellaDati)
                    ContaCelleDati += 1
                    ReportExcelDati.Add(RigaDati)
                    ContaRigheDati += 1


                    strAnnoSel = AnnoSel
                    GeneraExcel_DatiProd(ReportExcelDati, ReportExcelCella, ContaRigheDati, DBData, strAnnoSel, MeseSel, SettimanaSel, GiornoSel, ImpiantoSel, singlaLinea, ModoClick, MultiLinea)
                    AnnoSel = CInt(strAnnoSel)

                    ContaCelleDati = 0
                    RigaDati = New ArrayList
                    CellaDati = New ExcelMaker.ExcelMaker.CellProperty
                    CellaDati.CellSpan = 0
                    CellaDati.RowSpan = 0
                    CellaDati.StyleName = "Style"
                    RigaDati.Add(" ")
                    ReportExcelCella.Add(ContaRigheDati & "/" & ContaCelleDati, CellaDati)
                    ContaCelleDati += 1
                    ReportExcelDati.Add(RigaDati)
                    ContaRigheDati += 1

                    strAnnoSel = AnnoSel
                    GeneraExcel_DatiDettScarti(ReportExcelDati, ReportExcelCella, ContaRigheDati, DBData, strAnnoSel, MeseSel, SettimanaSel, GiornoSel, ImpiantoSel, singlaLinea, ModoClick)
                    AnnoSel = CInt(strAnnoSel)
                Next
            End If


            ' ExcelMaker receives one entry named ScartiProd: the data and style maps are keyed by
            ' that name, and IndexCollection lists it.
            EM = New ExcelMaker.ExcelMaker
            ReportExcelCellaAppoggio = New Hashtable
            ReportExcelCellaAppoggio.Add("ScartiProd", ReportExcelDati)
            ReportExcelCellaGenerale = New Hashtable
            ReportExcelCellaGenerale.Add("ScartiProd", ReportExcelCella)
            ReportExcelCollectionIndici = New ArrayList
            ReportExcelCollectionIndici.Add("ScartiProd")

            ' Style names used by the row helpers must exist in this collection. The method
            ' returns Nothing after logging if building it fails.
            EM.StyleCollection = GeneraExcel_CreaStile()
            EM.DataCollection = ReportExcelCellaAppoggio
            EM.IndexCollection = ReportExcelCollectionIndici
            EM.ApplyStyleCollection = ReportExcelCellaGenerale

            ' The file is written only after every block has been collected. A helper that failed
            ' midway still leaves its partial rows in the output.
            EM.GenerateFile(IndirizzoTarget)
            DBData.Close()
            Return Utility.CryptData(IndirizzoTarget)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Defines the four named styles the row helpers refer to by StyleName: bold title, bold header
    ''' on a Bisque background, plain text, and numeric cells using the General Number format.
    ''' </summary>
    Private Function GeneraExcel_CreaStile() As ArrayList
        Try
            Dim excelStyleCollection As New ArrayList
            Dim ss As ExcelMaker.ExcelMaker.StyleSheet

            ss = New ExcelMaker.ExcelMaker.StyleSheet
            ss.Font.Color = Color.Black
            ss.Font.Family = "Arial Unicode MS"
            ss.Font.Bold = True
            ss.Font.Enable = True
            ss.Name = "StyleIntestazione"
            excelStyleCollection.Add(ss)

            ss = New ExcelMaker.ExcelMaker.StyleSheet
            ss.Font.Color = Color.Black
            ss.Font.Family = "Arial Unicode MS"
            ss.Font.Bold = True
            ss.Font.Enable = True
            ss.BackColor = Color.Bisque
            ss.Name = "StyleHeader"
            excelStyleCollection.Add(ss)

            ss = New ExcelMaker.ExcelMaker.StyleSheet
            ss.Font.Color = Color.Black
            ss.Font.Family = "Arial Unicode MS"
            ss.Font.Bold = False
            ss.Font.Enable = True
            ss.Name = "Style"
            excelStyleCollection.Add(ss)

            ss = New ExcelMaker.ExcelMaker.StyleSheet
            ss.NumberFormat = "General Number"
            ss.Font.Color = Color.Black
            ss.Font.Family = "Arial Unicode MS"
            ss.Font.Bold = False
            ss.Font.Enable = True
            ss.Name = "DecimalStyle"
            excelStyleCollection.Add(ss)


            Return excelStyleCollection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the single title row, spanning 10 columns, whose text describes the period chosen by
    ''' ModoClick. Month and day are padded to two digits, so mode "giorno" with month "3" and day
    ''' "7" appends the year followed by 0307. Week and month texts are added only when non-blank;
    ''' any other mode leaves just the base title.
    ''' </summary>
    Private Sub GeneraExcel_Intestazione(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, ByVal AnnoSel As Integer, ByVal MeseSel As String, ByVal SettimanaSel As String, ByVal GiornoSel As String, ByVal ImpiantoSel As String, ByVal ModoClick As String)
        Try
            Dim ContaCelle As Integer = 0
            Dim Riga As ArrayList = New ArrayList
            Dim Colonna As ExcelMaker.ExcelMaker.CellProperty

            '-------------------------------------------------------------------------------------------------------------
            'RIGA 0 : TITOLO TABELLA
            '-------------------------------------------------------------------------------------------------------------
            Colonna = New ExcelMaker.ExcelMaker.CellProperty
            Colonna.CellSpan = 10
            Colonna.RowSpan = 0
            Colonna.StyleName = "StyleIntestazione"
            Dim ReportName As String = "Dettagli scarti produzione"
            Select Case ModoClick
                Case "giorno"
                    ReportName &= " in data:  " & AnnoSel & MeseSel.ToString.PadLeft(2, "0") & GiornoSel.ToString.PadLeft(2, "0")
                Case "settimana"
                    If If(SettimanaSel, "").Trim <> "" Then
                        ReportName &= " Settimana:  " & SettimanaSel & " Anno: " & AnnoSel
                    End If
                Case "mese"
                    If If(MeseSel, "").Trim <> "" Then
                        ReportName &= " Mese:  " & MeseSel.ToString.PadLeft(2, "0") & " Anno: " & AnnoSel
                    End If
                Case "anno", ""
                    ' AnnoSel is an Integer, so its string form is never blank and the year is
                    ' always appended in this case.
                    If If(CStr(AnnoSel), "").Trim <> "" Then
                        ReportName &= "  Anno: " & AnnoSel
                    End If
            End Select

            Riga.Add(ReportName)
            Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
            ContaCelle += 1

            Righe.Add(Riga)
            ContaRighe += 1

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Writes an optional line title row, only when MultiLinea is set, then a header row of one
    ''' blank cell and twelve month names in StyleHeader. Both data helpers call it. The defect
    ''' block passes an empty line and False, so it gets only the month row.
    ''' </summary>
    Private Sub GeneraExcel_Header(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, ByVal LineaSel As String, ByVal MultiLinea As Boolean)
        Try
            Dim ContaCelle As Integer = 0
            Dim Riga As ArrayList = New ArrayList
            Dim Colonna As ExcelMaker.ExcelMaker.CellProperty

            '-------------------------------------------------------------------------------------------------------------
            'RIGA 0 : TITOLO TABELLA
            '-------------------------------------------------------------------------------------------------------------
            Colonna = New ExcelMaker.ExcelMaker.CellProperty
            If MultiLinea Then
                Colonna = New ExcelMaker.ExcelMaker.CellProperty
                Colonna.CellSpan = 10
                Colonna.RowSpan = 0
                Colonna.StyleName = "StyleIntestazione"
                ' The title carries the line code and its description from an_prz_linee, looked up
                ' on the shared connection.
                Dim strIntestazione As String = "Linea produzione: " & LineaSel & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", LineaSel, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                Riga.Add(strIntestazione)
                Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                ContaCelle += 1

                Righe.Add(Riga)
                ContaRighe += 1
            End If

            ContaCelle = 0
            Riga = New ArrayList()

            Colonna = New ExcelMaker.ExcelMaker.CellProperty
            Colonna.CellSpan = 0
            Colonna.RowSpan = 0
            Colonna.StyleName = "StyleHeader"
            Riga.Add(" ")
            Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
            ContaCelle += 1


            For I As Integer = 1 To 12
                Colonna = New ExcelMaker.ExcelMaker.CellProperty
                Colonna.CellSpan = 0
                Colonna.RowSpan = 0
                Colonna.StyleName = "StyleHeader"
                Select Case I
                    Case 1
                        Riga.Add("gennaio")
                    Case 2
                        Riga.Add("febbraio")
                    Case 3
                        Riga.Add("marzo")
                    Case 4
                        Riga.Add("aprile")
                    Case 5
                        Riga.Add("maggio")
                    Case 6
                        Riga.Add("giugno")
                    Case 7
                        Riga.Add("luglio")
                    Case 8
                        Riga.Add("agosto")
                    Case 9
                        Riga.Add("settembre")
                    Case 10
                        Riga.Add("ottobre")
                    Case 11
                        Riga.Add("novembre")
                    Case 12
                        Riga.Add("dicembre")
                End Select
                Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                ContaCelle += 1
            Next

            Righe.Add(Riga)
            ContaRighe += 1

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Writes the production block for one plant or line: month header, then produced, optional
    ''' controlled, gross quantity, gross ppm, cumulative gross ppm, net quantity, net ppm and
    ''' cumulative net ppm rows. Unlike the PDF table, every month cell holds a number, with 0 for
    ''' missing months. In line mode the filter is always the whole year; in plant mode ModoClick
    ''' narrows it.
    ''' </summary>
    Private Sub GeneraExcel_DatiProd(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef AnnoSel As String, ByRef MeseSel As String, ByRef SettimanaSel As String, ByRef GiornoSel As String, ByVal ImpiantoSel As String, ByVal LineaSel As String, ByVal ModoClick As String, ByVal MultiLinea As Boolean)
        Try
            '----------- CHIAMO L'HEADER PER QUESTA CHIAMATA
            GeneraExcel_Header(DBData, Righe, Cella, ContaRighe, LineaSel, MultiLinea)

            'INIZIALIZZO LE HASH CHE CONTERRANNO I DATI PER LE CELLE DELLA TABELLA ANNUALE
            '------------------------------------------------------------------------------

            Dim DatePartMese As String = Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.SmallDateFormat, TelnoVan.TelnoVan.DatePart.Month)
            Dim CentroDiLavoroProdotto As String = ""

            Dim HashQuantitaProd As New Hashtable
            Dim HashQuantitaControllata As New Hashtable
            Dim HashQuantitaScarti As New Hashtable
            Dim HashQuantitaRecuperati As New Hashtable
            Dim HashQuantitaNonRecuperati As New Hashtable
            Dim SelectSQL As String = ""

            'imposto i criteri di ricerca 
            If If(ImpiantoSel, "").Trim <> "" Then
                SelectSQL = "SELECT CENTRODILAVORO,ANNO," & DatePartMese & " AS MESE,"
                SelectSQL &= " SUM(QUANTITAPRODOTTA) as QUANTITAPRODOTTA,SUM(QUANTITACONTROLLATA) as QUANTITACONTROLLATA,SUM(QUANTITASCARTI) as QUANTITASCARTI,SUM(QUANTITARECUPERATA) as QUANTITARECUPERATA,SUM(QUANTITANONRECUPERATA) as QUANTITANONRECUPERATA"
                SelectSQL &= " FROM velvoro_st_ordprz "

                ' The parameterised centre filter comes first, so each period clause below can
                ' simply be appended with AND.
                SelectSQL &= " WHERE CENTRODILAVORO=?"

                Select Case ModoClick
                    Case "giorno"
                        If If(GiornoSel, "").Trim <> "" AndAlso If(MeseSel, "").Trim <> "" AndAlso If(AnnoSel, "").Trim <> "" Then
                            ' DATA is compared with a yyyyMMdd number built by concatenation. The
                            ' filter applies only when day, month and year are all present: month
                            ' "3" and day "7" compare DATA with the year followed by 0307.
                            SelectSQL &= " AND DATA=" & AnnoSel & CInt(MeseSel).ToString.PadLeft(2, "0") & CInt(GiornoSel).ToString.PadLeft(2, "0")
                        End If
                    Case "settimana"
                        If If(SettimanaSel, "").Trim <> "" Then

                            ' Week mode pairs SETTIMANA with ANNO so that week numbers from
                            ' different years are not mixed.
                            SelectSQL &= " AND SETTIMANA=" & CInt(SettimanaSel) & " AND ANNO=" & If(AnnoSel, "").Trim & ""
                        End If
                    Case "mese"
                        If If(MeseSel, "").Trim <> "" Then
                            ' The month range uses day 31 as the upper bound for every month. As
                            ' yyyyMMdd numbers, month 2 of year Y runs from Y0201 to Y0231, which
                            ' still includes every real day of a shorter month.
                            SelectSQL &= " AND DATA>=" & AnnoSel & CInt(MeseSel).ToString.PadLeft(2, "0") & "01 AND Data<=" & AnnoSel & CInt(MeseSel).ToString.PadLeft(2, "0") & "31"
                        End If
                    Case "anno", ""
                        If If(AnnoSel, "").Trim <> "" Then
                            ' In year mode the query covers the whole year, which matches the PDF
                            ' report's filter.
                            SelectSQL &= " AND ANNO=" & If(AnnoSel, "").Trim & ""
                        End If
                End Select

                SelectSQL &= " GROUP BY CENTRODILAVORO,ANNO," & DatePartMese
                SelectSQL &= " ORDER BY ANNO," & DatePartMese
            Else
                SelectSQL = "SELECT LINEAPRODUZIONE,ANNO," & DatePartMese & " AS MESE, '' AS CENTRODILAVORO,"
                SelectSQL &= " SUM(QUANTITAPRODOTTA) as QUANTITAPRODOTTA,SUM(QUANTITACONTROLLATA) as QUANTITACONTROLLATA,SUM(QUANTITASCARTI) as QUANTITASCARTI,SUM(QUANTITARECUPERATA) as QUANTITARECUPERATA,SUM(QUANTITANONRECUPERATA) as QUANTITANONRECUPERATA"
                ' Line mode ignores ModoClick and always filters on the whole year AnnoSel.
                SelectSQL &= " FROM velvoro_st_ordprz WHERE ANNO=" & AnnoSel
                SelectSQL &= " AND LINEAPRODUZIONE=?"
                SelectSQL &= " GROUP BY LINEAPRODUZIONE,ANNO," & DatePartMese
                SelectSQL &= " ORDER BY ANNO," & DatePartMese
            End If

            Dim DataAdapter As New System.Data.Odbc.OdbcDataAdapter(SelectSQL, DBData)
            DataAdapter.SelectCommand.Parameters.AddWithValue("@Filtro", If(If(ImpiantoSel, "").Trim <> "", ImpiantoSel, If(LineaSel, "")))
            Dim DataSource As System.Data.DataTable
            DataSource = New System.Data.DataTable
            Dim Rec As System.Data.IDataReader

            '------------------CICLO SULLE RIGHE ANNUALI PER RECUPERARE TUTTI I DATI PERMESSI
            DataAdapter.Fill(DataSource)
            Rec = DataSource.CreateDataReader
            While Rec.Read
                ' Same month keys and the same one-row-per-month rule as the PDF builder: a
                ' repeated month makes Add throw, and the Catch logs it with this block only
                ' partly written.
                HashQuantitaProd.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITAPRODOTTA"))
                HashQuantitaControllata.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITACONTROLLATA"))
                HashQuantitaScarti.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITASCARTI"))
                HashQuantitaRecuperati.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITARECUPERATA"))
                HashQuantitaNonRecuperati.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITANONRECUPERATA"))

                'recupero il centro di lavoro
                If CentroDiLavoroProdotto.Trim = "" Then
                    CentroDiLavoroProdotto = Rec("CENTRODILAVORO")
                End If
            End While
            DataAdapter.Fill(DataSource)
            '------------------------FINE CICLO

            'RECUPERO I DATI RELATIVI AL CENTRO DI LAVORO
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            Dim CentroDiLavoro As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione
            CentroDiLavoro = Nothing
            ' The throw lands in this method's own Catch, so after the month header nothing more
            ' is written for this block, and GeneraReportExcel continues with the defect block.
            If If(ImpiantoSel, "").Trim <> "" Then
                CentroDiLavoro = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, ImpiantoSel)
                If If(CentroDiLavoro.Codice, "").Trim = "" Then
                    Throw New Exception("er_RecuperaCentroDiLavoro")
                End If

            ElseIf If(CentroDiLavoroProdotto, "").Trim <> "" Then
                CentroDiLavoro = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, CentroDiLavoroProdotto)
                If If(CentroDiLavoro.Codice, "").Trim = "" Then
                    Throw New Exception("er_RecuperaCentroDiLavoro")
                End If
            End If

            '-------------------------------------------------------------------------------------------------------------
            'RIGA 2 : RIGA QUANTITA PRODOTTA
            '-------------------------------------------------------------------------------------------------------------
            Dim ContaCelle As Integer = 0
            Dim Riga As ArrayList
            Dim Colonna As ExcelMaker.ExcelMaker.CellProperty
            Riga = New ArrayList
            Colonna = New ExcelMaker.ExcelMaker.CellProperty
            Colonna.CellSpan = 0
            Colonna.RowSpan = 0
            Colonna.StyleName = "Style"
            Riga.Add("Q.TA' PRODOTTA:")
            Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
            ContaCelle += 1

            For I As Integer = 1 To 12
                Colonna = New ExcelMaker.ExcelMaker.CellProperty
                Colonna.CellSpan = 0
                Colonna.RowSpan = 0
                Colonna.StyleName = "DecimalStyle"
                ' Missing months are written as 0 rather than left blank, so the DecimalStyle
                ' cells stay numeric.
                If HashQuantitaProd.ContainsKey(I) Then
                    Riga.Add(Decimal.Parse(HashQuantitaProd(I)))
                Else
                    Riga.Add(0)
                End If
                Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                ContaCelle += 1
            Next

            Righe.Add(Riga)
            ContaRighe += 1


            '-------------------------------------------------------------------------------------------------------------
            'RIGA 3 : RIGA CONTROLLATA
            '-------------------------------------------------------------------------------------------------------------
            If CentroDiLavoro.Controllo Then
                ContaCelle = 0
                Riga = New ArrayList
                Colonna = New ExcelMaker.ExcelMaker.CellProperty
                Colonna.CellSpan = 0
                Colonna.RowSpan = 0
                Colonna.StyleName = "Style"
                Riga.Add("Q.TA' CONTROLLATA:")
                Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                ContaCelle += 1

                For I As Integer = 1 To 12
                    Colonna = New ExcelMaker.ExcelMaker.CellProperty
                    Colonna.CellSpan = 0
                    Colonna.RowSpan = 0
                    Colonna.StyleName = "DecimalStyle"
                    If HashQuantitaControllata.ContainsKey(I) Then
                        Riga.Add(Decimal.Parse(HashQuantitaControllata(I)))
                    Else
                        Riga.Add(0)
                    End If
                    Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                    ContaCelle += 1
                Next

                Righe.Add(Riga)
                ContaRighe += 1
            End If

            '-------------------------------------------------------------------------------------------------------------
            'RIGA 4 : RIGA SCARTO LORDO
            '-------------------------------------------------------------------------------------------------------------
            ContaCelle = 0
            Riga = New ArrayList
            Colonna = New ExcelMaker.ExcelMaker.CellProperty
            Colonna.CellSpan = 0
            Colonna.RowSpan = 0
            Colonna.StyleName = "Style"
            Riga.Add("Q.TA' SCARTO LORDO:")
            Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
            ContaCelle += 1

            For I As Integer = 1 To 12
                Colonna = New ExcelMaker.ExcelMaker.CellProperty
                Colonna.CellSpan = 0
                Colonna.RowSpan = 0
                Colonna.StyleName = "DecimalStyle"
                If HashQuantitaScarti.ContainsKey(I) Then
                    Riga.Add(Decimal.Parse(HashQuantitaScarti(I)))
                Else
                    Riga.Add(0)
                End If
                Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                ContaCelle += 1
            Next

            Righe.Add(Riga)
            ContaRighe += 1

            '-------------------------------------------------------------------------------------------------------------
            'RIGA 5to : RIGA scarto lordo
            '-------------------------------------------------------------------------------------------------------------
            ContaCelle = 0
            Riga = New ArrayList
            Colonna = New ExcelMaker.ExcelMaker.CellProperty
            Colonna.CellSpan = 0
            Colonna.RowSpan = 0
            Colonna.StyleName = "Style"
            Riga.Add("SCARTO LORDO (ppm):")
            Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
            ContaCelle += 1

            For I As Integer = 1 To 12
                Colonna = New ExcelMaker.ExcelMaker.CellProperty
                Colonna.CellSpan = 0
                Colonna.RowSpan = 0
                Colonna.StyleName = "DecimalStyle"
                ' Same ppm rule as the PDF: months with no scrap, or with zero production, get 0.
                ' For example, 150 out of 50,000 gives 3,000.
                If HashQuantitaScarti.ContainsKey(I) AndAlso HashQuantitaScarti(I) > 0 AndAlso HashQuantitaProd(I) <> 0 Then
                    Riga.Add(Decimal.Parse(HashQuantitaScarti(I) / HashQuantitaProd(I) * 1000000))
                Else
                    Riga.Add(0)
                End If
                Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                ContaCelle += 1
            Next

            Righe.Add(Riga)
            ContaRighe += 1

            '-------------------------------------------------------------------------------------------------------------
            'RIGA 5bis : RIGA scarto lordo Progressivo
            '-------------------------------------------------------------------------------------------------------------
            ContaCelle = 0
            Riga = New ArrayList
            Colonna = New ExcelMaker.ExcelMaker.CellProperty
            Colonna.CellSpan = 0
            Colonna.RowSpan = 0
            Colonna.StyleName = "Style"
            Riga.Add("SCARTO LORDO PROG (ppm):")
            Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
            ContaCelle += 1

            Dim valSLprog As Decimal = 0
            Dim valProdProg As Decimal = 0
            ' Running totals from January, where a missing month adds nothing. The first month
            ' with both totals positive starts a non-zero figure that carries through the rest of
            ' the year.
            For I As Integer = 1 To 12
                'qua sommo la proprieta e aggiungo la cellas
                valSLprog += HashQuantitaScarti(I)
                valProdProg += HashQuantitaProd(I)

                Colonna = New ExcelMaker.ExcelMaker.CellProperty
                Colonna.CellSpan = 0
                Colonna.RowSpan = 0
                Colonna.StyleName = "DecimalStyle"
                If valSLprog > 0 AndAlso valProdProg > 0 Then
                    Riga.Add(Decimal.Parse(valSLprog / valProdProg * 1000000))
                Else
                    Riga.Add(0)
                End If
                Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                ContaCelle += 1
            Next

            Righe.Add(Riga)
            ContaRighe += 1

            '-------------------------------------------------------------------------------------------------------------
            'RIGA 6 : RIGA scarto netto
            '-------------------------------------------------------------------------------------------------------------
            ContaCelle = 0
            Riga = New ArrayList
            Colonna = New ExcelMaker.ExcelMaker.CellProperty
            Colonna.CellSpan = 0
            Colonna.RowSpan = 0
            Colonna.StyleName = "Style"
            Riga.Add("Q.TA' SCARTO NETTO:")
            Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
            ContaCelle += 1

            For I As Integer = 1 To 12
                Colonna = New ExcelMaker.ExcelMaker.CellProperty
                Colonna.CellSpan = 0
                Colonna.RowSpan = 0
                Colonna.StyleName = "DecimalStyle"
                ' The key check uses the recovered table while the value comes from the
                ' non-recovered one. Both were filled with the same month keys, so the two always
                ' agree.
                If HashQuantitaRecuperati.ContainsKey(I) Then
                    Riga.Add(Decimal.Parse(HashQuantitaNonRecuperati(I)))
                Else
                    Riga.Add(0)
                End If
                Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                ContaCelle += 1
            Next

            Righe.Add(Riga)
            ContaRighe += 1

            '-------------------------------------------------------------------------------------------------------------
            'RIGA 6bis : RIGA scarto TOTALE  in ppm
            '-------------------------------------------------------------------------------------------------------------
            ContaCelle = 0
            Riga = New ArrayList
            Colonna = New ExcelMaker.ExcelMaker.CellProperty
            Colonna.CellSpan = 0
            Colonna.RowSpan = 0
            Colonna.StyleName = "Style"
            Riga.Add("SCARTO NETTO (ppm):")
            Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
            ContaCelle += 1

            For I As Integer = 1 To 12
                Colonna = New ExcelMaker.ExcelMaker.CellProperty
                Colonna.CellSpan = 0
                Colonna.RowSpan = 0
                Colonna.StyleName = "DecimalStyle"
                If HashQuantitaNonRecuperati.ContainsKey(I) AndAlso HashQuantitaNonRecuperati(I) > 0 AndAlso HashQuantitaProd(I) <> 0 Then
                    Riga.Add(Decimal.Parse(HashQuantitaNonRecuperati(I) / HashQuantitaProd(I) * 1000000))
                Else
                    Riga.Add(0)
                End If
                Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                ContaCelle += 1
            Next

            Righe.Add(Riga)
            ContaRighe += 1

            '-------------------------------------------------------------------------------------------------------------
            'RIGA 6quatro : RIGA scarto TOTALE  in ppm in progressivo
            '-------------------------------------------------------------------------------------------------------------
            ContaCelle = 0
            Riga = New ArrayList
            Colonna = New ExcelMaker.ExcelMaker.CellProperty
            Colonna.CellSpan = 0
            Colonna.RowSpan = 0
            Colonna.StyleName = "Style"
            Riga.Add("SCARTO NETTO PROG (ppm):")
            Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
            ContaCelle += 1

            Dim valSNprog As Decimal = 0
            Dim valProdProg2 As Decimal = 0
            For I As Integer = 1 To 12
                'qua sommo la proprieta e aggiungo la cellas
                valSNprog += HashQuantitaNonRecuperati(I)
                valProdProg2 += HashQuantitaProd(I)

                Colonna = New ExcelMaker.ExcelMaker.CellProperty
                Colonna.CellSpan = 0
                Colonna.RowSpan = 0
                Colonna.StyleName = "DecimalStyle"
                ' As in the PDF, only months with positive net scrap of their own get the
                ' cumulative figure; the others are written as 0.
                If HashQuantitaNonRecuperati.ContainsKey(I) AndAlso HashQuantitaNonRecuperati(I) > 0 Then
                    Riga.Add(Decimal.Parse(valSNprog / valProdProg2 * 1000000))
                Else
                    Riga.Add(0)
                End If
                Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                ContaCelle += 1
            Next

            Righe.Add(Riga)
            ContaRighe += 1

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row per defect code with its monthly quantities for the same plant or line, after
    ''' a month header. The data come from a nested table that maps each defect code to a
    ''' month-keyed table of quantities, plus a second table mapping code to description for the
    ''' label cell.
    ''' </summary>
    Private Sub GeneraExcel_DatiDettScarti(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef AnnoSel As String, ByVal MeseSel As String, ByVal SettimanaSel As String, ByVal GiornoSel As String, ByVal ImpiantoSel As String, ByVal LineaSel As String, ByVal ModoClick As String)
        Try
            '----------- CHIAMO L'HEADER PER QUESTA CHIAMATA
            GeneraExcel_Header(DBData, Righe, Cella, ContaRighe, "", False)

            'INIZIALIZZO LE HASH CHE CONTERRANNO I DATI PER LE CELLE DELLE SINGOLE RIGHE ANNUALI
            Dim HashDettaglioScarti As New Hashtable
            Dim HashDatiCodiciDifetto As New Hashtable
            Dim DatePartMese As String = Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.SmallDateFormat, TelnoVan.TelnoVan.DatePart.Month)
            Dim SelectSQL As String = ""

            'imposto i criteri di ricerca 
            If If(ImpiantoSel, "").Trim <> "" Then
                ' Defect totals are grouped per month here, unlike the PDF's yearly ranking, and
                ' ordered by month and then code.
                SelectSQL = "SELECT CODICEDIFETTO,DESCRIZIONEDIFETTO,SUM(QUANTITA)AS QUANTITA,SUM(QUANTITANONRECUPERATA)as QUANTITANONRECUPERATA" & "," & DatePartMese & "AS MESE"
                SelectSQL &= " FROM velvoro_st_difprz "

                SelectSQL &= " WHERE CENTRODILAVORO=?"

                Select Case ModoClick
                    Case "giorno"
                        If If(GiornoSel, "").Trim <> "" AndAlso If(MeseSel, "").Trim <> "" AndAlso If(AnnoSel, "").Trim <> "" Then
                            SelectSQL &= " AND DATA=" & AnnoSel & CInt(MeseSel).ToString.PadLeft(2, "0") & CInt(GiornoSel).ToString.PadLeft(2, "0")
                        End If
                    Case "settimana"
                        If If(SettimanaSel, "").Trim <> "" Then
                            SelectSQL &= " AND SETTIMANA=" & CInt(SettimanaSel) & " AND ANNO=" & If(AnnoSel, "").Trim & ""
                        End If
                    Case "mese"
                        If If(MeseSel, "").Trim <> "" Then
                            SelectSQL &= " AND DATA>=" & AnnoSel & CInt(MeseSel).ToString.PadLeft(2, "0") & "01 AND Data<=" & AnnoSel & CInt(MeseSel).ToString.PadLeft(2, "0") & "31"
                        End If
                    Case "anno", ""
                        If If(AnnoSel, "").Trim <> "" Then
                            SelectSQL &= " AND ANNO=" & If(AnnoSel, "").Trim & ""
                        End If
                End Select

                SelectSQL &= " GROUP BY CODICEDIFETTO,DESCRIZIONEDIFETTO," & DatePartMese
                SelectSQL &= " ORDER BY " & DatePartMese & ",CODICEDIFETTO"
            Else
                SelectSQL = "SELECT CODICEDIFETTO,DESCRIZIONEDIFETTO,SUM(QUANTITA)AS QUANTITA,SUM(QUANTITANONRECUPERATA)as QUANTITANONRECUPERATA," & DatePartMese & " AS MESE"
                ' Line mode again ignores ModoClick and covers the whole year.
                SelectSQL &= " FROM velvoro_st_difprz WHERE ANNO=" & AnnoSel
                SelectSQL &= " AND LINEAPRODUZIONE=?"
                SelectSQL &= " GROUP BY CODICEDIFETTO,DESCRIZIONEDIFETTO," & DatePartMese
                SelectSQL &= " ORDER BY " & DatePartMese & ",CODICEDIFETTO"
            End If

            Dim DataAdapter As New System.Data.Odbc.OdbcDataAdapter(SelectSQL, DBData)
            DataAdapter.SelectCommand.Parameters.AddWithValue("@Filtro", If(If(ImpiantoSel, "").Trim <> "", ImpiantoSel, If(LineaSel, "")))
            Dim DataSource As System.Data.DataTable
            DataSource = New System.Data.DataTable
            Dim Rec As System.Data.IDataReader

            '------------------CICLO SULLE RIGHE ANNUALI PER RECUPERARE TUTTI I DATI PERMESSI
            DataAdapter.Fill(DataSource)
            Rec = DataSource.CreateDataReader
            While Rec.Read
                'inserisco la tabella in memoria
                If HashDettaglioScarti.ContainsKey(Rec("CODICEDIFETTO")) Then
                    'se è gia' presente il difetto, aggiungo il mese
                    Dim AppoggioHashQuantita As Hashtable = CType(HashDettaglioScarti(Rec("CODICEDIFETTO")), Hashtable)
                    If Not AppoggioHashQuantita.ContainsKey(Integer.Parse(Rec("MESE"))) Then
                        AppoggioHashQuantita.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITA"))
                    End If
                Else
                    'altrimenti aggiungo la tabella hash delle quantita per mese
                    Dim AppoggioHashQuantita As New Hashtable
                    AppoggioHashQuantita.Add(Integer.Parse(Rec("MESE")), Rec("QUANTITA"))
                    HashDettaglioScarti.Add(Rec("CODICEDIFETTO"), AppoggioHashQuantita)
                    HashDatiCodiciDifetto.Add(Rec("CODICEDIFETTO"), Rec("DESCRIZIONEDIFETTO"))
                End If

            End While
            Rec.Close()
            '------------------------FINE CICLO

            '------------------------INIZIO CICLO
            Dim NomiCodiciDifetto As IEnumerator
            ' Hashtable enumeration order is not defined, so the defect rows appear in no
            ' particular code or quantity order.
            NomiCodiciDifetto = HashDettaglioScarti.GetEnumerator

            While NomiCodiciDifetto.MoveNext

                '-------------------------------------------------------------------------------------------------------------
                'RIGA n°: RIGA CODICI DIFETTO
                '-------------------------------------------------------------------------------------------------------------
                Dim ContaCelle As Integer = 0
                Dim Riga As ArrayList
                Dim Colonna As ExcelMaker.ExcelMaker.CellProperty
                Riga = New ArrayList
                Colonna = New ExcelMaker.ExcelMaker.CellProperty
                Colonna.CellSpan = 0
                Colonna.RowSpan = 0
                Colonna.StyleName = "Style"
                ' Each code was added to both tables in the same branch, so the description is
                ' always found here and the label cell is filled.
                If HashDatiCodiciDifetto.ContainsKey(NomiCodiciDifetto.Current.key) Then
                    Riga.Add(HashDatiCodiciDifetto(NomiCodiciDifetto.Current.key))
                End If
                Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                ContaCelle += 1

                Dim AppoggioHashQuantita As Hashtable
                AppoggioHashQuantita = NomiCodiciDifetto.Current.value

                For I As Integer = 1 To 12
                    Colonna = New ExcelMaker.ExcelMaker.CellProperty
                    Colonna.CellSpan = 0
                    Colonna.RowSpan = 0
                    Colonna.StyleName = "DecimalStyle"
                    If AppoggioHashQuantita.ContainsKey(I) Then
                        ' Months with no quantity for this defect are written as 0, keeping all
                        ' twelve month cells numeric.
                        Riga.Add(Decimal.Parse(AppoggioHashQuantita(I)))
                    Else
                        Riga.Add(0)
                    End If
                    Cella.Add(ContaRighe & "/" & ContaCelle, Colonna)
                    ContaCelle += 1
                Next
                Righe.Add(Riga)
                ContaRighe += 1
            End While
            '------------------------FINE CICLO

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub


End Class
