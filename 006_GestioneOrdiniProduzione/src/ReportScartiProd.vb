' Builds a yearly production-scrap report, for one plant or for one or more production lines,
' either as a landscape PDF with tables and charts or as an Excel sheet, and returns the generated
' file path passed through CryptData, or an empty string after logging an error. GeneraReportPDF
' opens the company ODBC connection and, for each section, adds a footer, a repeating header and a
' data block. The data block queries monthly totals and defect totals, fills a month-by-measure
' table, and embeds a line chart and a pie chart that are saved as temporary PNG files, read back
' and then deleted. GeneraReportExcel follows the same plant-or-lines split, but collects rows in
' an ArrayList and per-cell style entries in a Hashtable keyed "row/column", with a ByRef row
' counter passed through every helper so the keys stay aligned with the rows. Every private helper
' catches and logs its own exceptions, so a failing helper leaves a partial document instead of
' stopping the caller.
Imports System.IO

Imports TelnoVan.TelnoVan

Imports PWKernel

''' <summary>
''' All fields are set once in the constructor and shared by the PDF and Excel paths; none of them
''' holds per-report state, so one instance can build several reports in sequence.
''' </summary>
Public Class ReportScartiProd

  Private Login As TelnoVan.TelnoVan.StrutturaLogin
  Private Utility As TelnoVan.TelnoVan
  Private Language As System.Collections.Generic.Dictionary(Of String, String)

  Private FunzioniOrdiniProduzione As FunzioniOrdiniProduzione
  ''' <summary>
  ''' Used by both data builders to load the plant record, whose Controllo flag decides whether the
  ''' controlled-quantity row is written.
  ''' </summary>
  Private FunzioniAnagrafiche As FunzioniAnagrafiche

  ''' <summary>
  ''' Only the TARGET_SCARTI_PPM key is read, by the line-chart builder; when the key is missing or
  ''' blank the chart falls back to a 3000 ppm target line.
  ''' </summary>
  Private ListaParametri As System.Collections.Generic.Dictionary(Of String, String) 'ListaParametri("TARGET_SCARTI_PPM")

  ''' <summary>
  ''' Every collaborator is built from the same login, so the connection string, the user recorded
  ''' with logged errors and the helper classes all agree. No connection is opened here; each public
  ''' report call opens and closes its own.
  ''' </summary>
  Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, _
                 ByVal LanguageValue As System.Collections.Generic.Dictionary(Of String, String), _
                 ByVal ListaParametriValue As System.Collections.Generic.Dictionary(Of String, String))
    Login = LoginValue
    Utility = New TelnoVan.TelnoVan(Login)
    Language = LanguageValue
    FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
    FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

    ListaParametri = ListaParametriValue
  End Sub

  ''' <summary>
  ''' Builds the yearly PDF. A non-blank ImpiantoSel selects the plant, and LineaSel then only
  ''' affects the chart file names. Otherwise LineaSel is a comma-separated list, and each line gets
  ''' its own header and data block in its own section. Returns the encrypted path, or "" after
  ''' logging any error.
  ''' </summary>
  Public Function GeneraReportPDF(ByVal AnnoSel As Integer, _
                                  ByVal ImpiantoSel As String, _
                                  ByVal LineaSel As String) As String
    Dim NomeFilePDF As String
    ' Declared outside the Try so the Finally block can see it and close it after a failure
    ' anywhere below, including a failed Open.
    Dim DBAzienda As New Odbc.OdbcConnection

    Try
      DBAzienda.ConnectionString = Login.DBAziendaString
      DBAzienda.Open()

      NomeFilePDF = "ScartiProd_"
      ' A plant run gets a fixed name per plant and year, so running it again replaces the earlier
      ' PDF. A line run turns the commas into underscores and adds a yyyyMMddHHmmss stamp, so
      ' lines "L1,L2" for year 2024 give ScartiProd_L1_L2_2024_ followed by the stamp and .pdf.
      If If(ImpiantoSel, "").Trim <> "" Then
        NomeFilePDF &= ImpiantoSel & "_" & CStr(AnnoSel) & ".pdf"
      Else
        ' If no plant is given and LineaSel is Nothing, Replace throws here; the catch logs it and
        ' the function returns an empty string without creating a file.
        NomeFilePDF &= LineaSel.Replace(",", "_") & "_" & CStr(AnnoSel) & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".pdf"
      End If
      ' The PDF is written to the same temporary folder that the chart builders use for their PNG
      ' files.
      Dim NomeFinalePDF As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.CartellaTemporanei, "GENERIC") & NomeFilePDF

      Dim rpt As New Siberix.Report.Report
      Dim Section As Siberix.Report.Section.ISection = rpt.AddSection
      Section.PageSize = Siberix.Report.PageSizes.A4
      ' Landscape A4 leaves room for the thirteen-column month table; every section added later in
      ' the line loop repeats these two settings, since they belong to the section and not to the
      ' report.
      Section.PageOrientation = Siberix.Report.PageOrientation.Landscape

      '**** Creazione del footer *****
      GeneraReportPDF_Footer(Section)

      ' With a plant, the whole report is one section whose queries filter by plant; LineaSel is
      ' passed on, but in this branch it only becomes part of the chart file names.
      If If(ImpiantoSel, "").Trim <> "" Then
        '*** Creazione dell'header ****
        GeneraReportPDF_Header(Section, DBAzienda, AnnoSel, ImpiantoSel, LineaSel)

        ' The data tables go into a container of this section, added after the header has been set
        ' up.
        Dim ContainerDati As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
        GeneraReportPDF_Dati(DBAzienda, ContainerDati, AnnoSel, ImpiantoSel, LineaSel)
      Else
        ' PrimaLinea lets the first line reuse the section created above, so a list of N lines
        ' yields exactly N sections, each with its own header and data block.
        Dim PrimaLinea As Boolean = True
        ' Split keeps spaces and empty items: "L1, L2" passes "L1" and " L2", and a trailing comma
        ' passes an empty code, and each item gets its own section and its own queries.
        For Each LineaElem As String In LineaSel.Split(",")
          ' From the second line on, a new section with its own footer keeps each header apart.
          If Not PrimaLinea Then
            Section = rpt.AddSection
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Landscape
            ' The footer call also attaches a new page-numbering object to this section, set up
            ' like the first one.
            GeneraReportPDF_Footer(Section)
          End If
          PrimaLinea = False
          '*** Creazione dell'header ****
          GeneraReportPDF_Header(Section, DBAzienda, AnnoSel, ImpiantoSel, LineaElem)

          Dim ContainerDati As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
          ' Each line element becomes the filter of its own data queries, so the lines are
          ' reported separately and never summed together.
          GeneraReportPDF_Dati(DBAzienda, ContainerDati, AnnoSel, ImpiantoSel, LineaElem)
        Next
      End If

      ' By this point the chart images are already embedded in memory and their temporary PNG
      ' files deleted, so only the PDF itself is written to disk here.
      rpt.Publish(NomeFinalePDF, Siberix.Report.FileFormat.Pdf)

      ' Closed here on success; the Finally block repeats the check so a failure before this line
      ' still releases the connection.
      DBAzienda.Close()

      Return Utility.CryptData(NomeFinalePDF)
    Catch ex As Exception
      ' Only failures in this function's own steps reach this handler, such as the connection, the
      ' file name or Publish. The helpers log their own errors and return normally, so most
      ' rendering problems still reach Publish and produce a partial PDF.
      Utility.LogRecord(ex, Login.Utente)

      Return ""
    Finally
      If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
    End Try
  End Function

  ''' <summary>
  ''' Adds a header repeated on each page of the section, with an optional company logo and a bold
  ''' title naming the plant, or the line when no plant is given, together with its description from
  ''' the master table. A failure is logged and leaves the section with whatever part of the header
  ''' was already added.
  ''' </summary>
  Private Sub GeneraReportPDF_Header(ByRef Section As Siberix.Report.Section.ISection, _
                                     ByRef DBData As Odbc.OdbcConnection, _
                                     ByVal MeseSel As Integer, _
                                     ByVal ImpiantoSel As String, _
                                     ByVal LineaSel As String)
    Dim CurrText As Siberix.Report.Text.IText
    Dim CurrImage As Siberix.Report.IImage

    Try
      Dim BrushBlack As Siberix.Graphics.Brush = Siberix.Graphics.Brushes.Black
      Dim FontHeaderPage As Siberix.Graphics.Font = New Siberix.Graphics.Font("Arial", 18, Siberix.Graphics.FontStyle.Bold)
      Dim StyleHeaderPage As New Siberix.Report.Text.Style(FontHeaderPage, BrushBlack)

      Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader
      Header.Repeat = True
      ' The 60-unit height has to hold both the logo, drawn at y 35 with height 30, and the title
      ' table at y 20.
      Header.Height = 60

      '*** Aggiunta dell'eventuale logo dell'azienda ****
      Dim NomeLogo As String

      ' The logo is optional: if LogoAzienda.png exists in the attachments folder it is drawn at
      ' 25,35 and scaled to 100 by 30; without the file the header holds only the title.
      NomeLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.CartellaAllegato, "GENERIC") & "LogoAzienda.png"
      If File.Exists(NomeLogo) Then
        Dim ImageLogo As Siberix.Graphics.Image = New Siberix.Graphics.Image(NomeLogo)
        CurrImage = Header.AddImage(ImageLogo, 25, 35)
        CurrImage.Width = New Siberix.Report.FixedWidth(100)
        CurrImage.Height = New Siberix.Report.FixedHeight(30)
      End If

      '*** Creazione del testo titolo dell'anagrafica principale ***
      Dim Table As Siberix.Report.Table.ITable
      Dim Row As Siberix.Report.Table.IRow

      Dim CellHeaderPage As Siberix.Report.Table.ICell
      ' The title table starts at x 150, to the right of the logo, which spans x 25 to 125, so the
      ' two never overlap.
      Table = Header.AddTable(150, 20)
      Table.Spacings.All = 0

      Row = Table.AddRow
      CellHeaderPage = Row.AddCell
      ' A single cell at relative width 100 makes the title take the full width of its table.
      CellHeaderPage.Width = New Siberix.Report.RelativeWidth(100)
      CellHeaderPage.Paddings.Vertical = 1
      CellHeaderPage.Paddings.Horizontal = 3
      CellHeaderPage.Alignment.Vertical = CType(4, Siberix.Report.Alignment)
      CurrText = CellHeaderPage.AddText
      CurrText.Alignment.Horizontal = CType(0, Siberix.Report.Alignment)
      CurrText.Style = StyleHeaderPage
      ' The plant test matches the one in GeneraReportPDF, so a plant section always gets the
      ' plant title and each line section gets its own line code in the title.
      If If(ImpiantoSel, "").Trim <> "" Then
        ' GetCodeValue looks up DESCRIZIONE by CODICE in the plant table, and the else branch does
        ' the same in the line table; plant P1 gives a title of the form "Scarti produzione
        ' impianto P1 - " followed by its description.
        CurrText.AddContent("Scarti produzione impianto " & ImpiantoSel & " - " & CStr(Utility.GetCodeValue(DBData, "an_prz_impianti", ImpiantoSel, "CODICE", "DESCRIZIONE", True)) & "")
      Else
        CurrText.AddContent("Scarti produzione linea " & LineaSel & " - " & CStr(Utility.GetCodeValue(DBData, "an_prz_linee", LineaSel, "CODICE", "DESCRIZIONE", True)) & "")
      End If

      Header.Repeat = True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Sets the page numbering for the section and adds a footer repeated on each page with the print
  ''' date and time, both read from the clock when the section is built. It is called once per
  ''' section, so every section gets its own numbering object.
  ''' </summary>
  Private Sub GeneraReportPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
    Dim PageNumbering As Siberix.Report.Section.PageNumbering
    Dim CurrText As Siberix.Report.Text.IText

    Try
      Dim BrushBlack As Siberix.Graphics.Brush = Siberix.Graphics.Brushes.Black
      Dim FontFooterPage As Siberix.Graphics.Font = New Siberix.Graphics.Font("Arial", 8)

      Dim StyleFooterPage As New Siberix.Report.Text.Style(FontFooterPage, BrushBlack)

      '*** Creazione del footer della pagina ****
      PageNumbering = New Siberix.Report.Section.PageNumbering
      PageNumbering.Template = "Pagina {0} di {2}"
      PageNumbering.Style = StyleFooterPage
      PageNumbering.OffsetY = 13
      PageNumbering.Continue = False
      PageNumbering.SkipFirst = False
      ' The numbering object is created anew on each call and assigned to this section only, so
      ' settings made for one section do not carry over to another.
      Section.PageNumbering = PageNumbering

      Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
      Footer.Repeat = True
      ' The 13-unit footer height matches OffsetY of the page numbering, both set for the same
      ' 8-point footer style.
      Footer.Height = 13

      '*** Creazione della data di stampa ****
      CurrText = Footer.AddText(15, 0)
      CurrText.Style = StyleFooterPage
      CurrText.Alignment = Siberix.Report.TextAlignment.Left
      ' The timestamp is the build time of the section, not the time the data was recorded, so
      ' sections built a moment apart can differ by a minute.
      CurrText.AddContent("Stampato il " & DateTime.Now.ToString("dd/MM/yyyy") & " alle " & DateTime.Now.ToString("HH:mm"))
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Builds one data block. It loads the year's monthly sums from st_ordprz_scarti, filtered by
  ''' plant or by line, into per-measure Hashtables keyed by month number, and computes a gross ppm
  ''' per month for the line chart. It then ranks the year's defect totals from st_difprz into eight
  ''' slots and lays out the month table, the line chart, the pie chart and the percentage table.
  ''' Any exception stops the block where it happens and is logged, so the section keeps whatever
  ''' was already added.
  ''' </summary>
  Private Sub GeneraReportPDF_Dati(ByRef DBData As Odbc.OdbcConnection, _
                                   ByVal Container As Siberix.Report.IContainer, _
                                   ByVal AnnoSel As Integer, _
                                   ByVal ImpiantoSel As String, _
                                   ByVal LineaSel As String)
    Dim CurrText As Siberix.Report.Text.IText
    Dim DataTable As DataTable
    Dim DataReader As IEnumerator

    Try
      Dim BrushBlack As Siberix.Graphics.Brush = Siberix.Graphics.Brushes.Black
      Dim FontDati As Siberix.Graphics.Font = New Siberix.Graphics.Font("Arial", 8)
      Dim StyleDati As New Siberix.Report.Text.Style(FontDati, BrushBlack)
      Dim FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)

      '*** Caricamento delle quantità che servono poi per il fonte dati dell'header della tabella ****
      Dim HashQuantitaProd As New Hashtable
      ' These five Hashtables, together with the one for produced quantity just above, map month
      ' numbers 1 to 12 to that month's summed value as returned by the query. Months with no row
      ' are simply absent, which the table builder shows as a blank cell.
      Dim HashQuantitaControllata As New Hashtable
      Dim HashQuantitaScarti As New Hashtable
      Dim HashQuantitaRecuperati As New Hashtable
      Dim HashQuantitaNonRecuperati As New Hashtable

      ' SortedList keeps the months in ascending key order, so the chart builder can look them up
      ' by month number; it holds one gross ppm value for each month that has a row.
      Dim HashScartiLordiAnno As New SortedList 'la useranno i grafici che liste che verranno prodotte
      Dim MinValScartiLordi As Decimal = 0
      ' Max starts at 0 and only grows, so with no rows at all it stays 0 and becomes 500 after
      ' the padding below.
      Dim MaxValScartiLordi As Decimal = 0
      Dim CentroDiLavoro As String = ""
      Dim StrSql As String = ""

      ' MesePart is a SQL fragment for the month of DATA produced by the utility class; it is used
      ' the same way in SELECT, GROUP BY and ORDER BY, so the grouping matches the MESE column
      ' that is read back.
      Dim MesePart As String = Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.ColonnaData, TelnoVan.TelnoVan.DatePart.Month)

      If If(ImpiantoSel, "").Trim <> "" Then
        ' Grouping by plant, year and month, with plant and year fixed in WHERE, gives at most one
        ' row per month, which the Hashtable Add calls below depend on.
        StrSql = "SELECT CENTRODILAVORO,ANNO," & MesePart & " AS MESE,"
        StrSql &= " SUM(QUANTITAPRODOTTA) as QUANTITAPRODOTTA,SUM(QUANTITACONTROLLATA) as QUANTITACONTROLLATA,SUM(QUANTITASCARTI) as QUANTITASCARTI,SUM(QUANTITARECUPERATA) as QUANTITARECUPERATA,SUM(QUANTITANONRECUPERATA) as QUANTITANONRECUPERATA"
        StrSql &= " FROM st_ordprz_scarti WHERE ANNO=" & CStr(AnnoSel)
        ' Doubling single quotes keeps a code that contains a quote inside the SQL string literal.
        StrSql &= " AND CENTRODILAVORO='" & ImpiantoSel.Replace("'", "''") & "'"
        StrSql &= " GROUP BY CENTRODILAVORO,ANNO," & MesePart
        StrSql &= " ORDER BY ANNO," & MesePart
      Else
        ' The literal '' AS CENTRODILAVORO keeps the column present in the line query, so the read
        ' loop uses the same item names in both branches; its blank value means no plant record is
        ' looked up later for a line.
        StrSql = "SELECT LINEAPRODUZIONE,ANNO," & MesePart & " AS MESE, '' AS CENTRODILAVORO,"
        StrSql &= " SUM(QUANTITAPRODOTTA) as QUANTITAPRODOTTA,SUM(QUANTITACONTROLLATA) as QUANTITACONTROLLATA,SUM(QUANTITASCARTI) as QUANTITASCARTI,SUM(QUANTITARECUPERATA) as QUANTITARECUPERATA,SUM(QUANTITANONRECUPERATA) as QUANTITANONRECUPERATA"
        StrSql &= " FROM st_ordprz_scarti WHERE ANNO=" & CStr(AnnoSel)
        ' The line code from the caller's split is used as is, so a code with a leading space
        ' matches only rows stored with that space.
        StrSql &= " AND LINEAPRODUZIONE ='" & LineaSel.Replace("'", "''") & "'"
        StrSql &= " GROUP BY LINEAPRODUZIONE,ANNO," & MesePart
        StrSql &= " ORDER BY ANNO," & MesePart
      End If

      ' GetIEnumerator returning Nothing is turned into an exception whose message carries the
      ' failed query, and the catch below logs it.
      DataReader = Utility.GetIEnumerator(DBData, StrSql)
      If DataReader Is Nothing Then
        Throw New Exception("er_GetIEnumerator_" & StrSql)
      End If

      While (DataReader.MoveNext)
        ' Hashtable.Add throws on a key that is already present, so a second row for the same
        ' month would stop the block here; the grouping above keeps it to one row per month.
        HashQuantitaProd.Add(CInt(DataReader.Current.Item("MESE")), DataReader.Current.Item("QUANTITAPRODOTTA"))
        HashQuantitaControllata.Add(CInt(DataReader.Current.Item("MESE")), DataReader.Current.Item("QUANTITACONTROLLATA"))
        HashQuantitaScarti.Add(CInt(DataReader.Current.Item("MESE")), DataReader.Current.Item("QUANTITASCARTI"))
        HashQuantitaRecuperati.Add(CInt(DataReader.Current.Item("MESE")), DataReader.Current.Item("QUANTITARECUPERATA"))
        HashQuantitaNonRecuperati.Add(CInt(DataReader.Current.Item("MESE")), DataReader.Current.Item("QUANTITANONRECUPERATA"))

        ' Gross ppm is scrap divided by production times 1,000,000: 12 scrapped out of 48,000
        ' produced gives 250 ppm. A month with zero production gets 0 instead of a division by
        ' zero.
        Dim ValoreScartoLordo As Decimal = If(CDec(DataReader.Current.Item("QUANTITAPRODOTTA")) <> 0, (DataReader.Current.Item("QUANTITASCARTI") / DataReader.Current.Item("QUANTITAPRODOTTA")) * 1000000, 0)
        HashScartiLordiAnno.Add(CInt(DataReader.Current.Item("MESE")), ValoreScartoLordo)

        ' Min takes the first value while it is still 0 and afterwards only decreases; a month at
        ' 0 ppm brings it back to 0, and the next month's value then replaces it.
        If MinValScartiLordi = 0 Then MinValScartiLordi = ValoreScartoLordo
        If ValoreScartoLordo < MinValScartiLordi Then MinValScartiLordi = ValoreScartoLordo
        If ValoreScartoLordo > MaxValScartiLordi Then MaxValScartiLordi = ValoreScartoLordo

        ' Only the first row's value is kept; in the line query that value is the blank literal,
        ' so CentroDiLavoro stays blank.
        If CentroDiLavoro = "" Then CentroDiLavoro = DataReader.Current.Item("CENTRODILAVORO")
      End While

      ' Max is raised by 500 ppm so the highest point stays below the top of the chart, and Min is
      ' lowered only when it is above 500, so it never becomes negative; values from 1,200 to
      ' 2,800 give 700 and 3,300.
      If MinValScartiLordi > 500 Then MinValScartiLordi -= 500
      MaxValScartiLordi += 500

      '**** Se viene visualizzata la stampa degli scarti di un impianto allora lo recupera! ****
      Dim ImpiantoProduzione As FunzioniAnagrafiche.ImpiantoProduzione = Nothing
      ' A plant is looked up from the caller's plant code, or else from the plant found in the
      ' data; a lookup that returns a blank Codice counts as an error and abandons the block
      ' before any table is drawn.
      If If(ImpiantoSel, "").Trim <> "" Then
        ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, ImpiantoSel)
        If If(ImpiantoProduzione.Codice, "").Trim = "" Then
          Throw New Exception("er_RecuperaCentroDiLavoro")
        End If
      ElseIf If(CentroDiLavoro, "").Trim <> "" Then
        ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, CentroDiLavoro)
        If If(ImpiantoProduzione.Codice, "").Trim = "" Then
          Throw New Exception("er_RecuperaCentroDiLavoro")
        End If
      End If

      '**** lettura degli scarti per differenziarli ***
      Dim CodiceDifetto1 As String
      Dim ValoreDifetto1 As Decimal
      Dim CodiceDifetto2 As String
      Dim ValoreDifetto2 As Decimal
      Dim CodiceDifetto3 As String
      Dim ValoreDifetto3 As Decimal
      Dim CodiceDifetto4 As String
      Dim ValoreDifetto4 As Decimal
      Dim CodiceDifetto5 As String
      Dim ValoreDifetto5 As Decimal
      Dim CodiceDifetto6 As String
      Dim ValoreDifetto6 As Decimal
      Dim CodiceDifetto7 As String
      Dim ValoreDifetto7 As Decimal
      Dim CodiceDifetto8 As String
      Dim ValoreDifetto8 As Decimal

      Dim TotValoreDifetti As Decimal = 0
      Dim ContaDifetto As Integer = 0 'variabile che mi dice se il difetto e' presente o meno per poterlo editare

      ' All eight slots start empty with value 0, so with fewer than eight defects the unused
      ' slots stay blank and zero; the pie still receives them, and the percentage table skips
      ' them.
      CodiceDifetto1 = ""
      ValoreDifetto1 = 0
      CodiceDifetto2 = ""
      ValoreDifetto2 = 0
      CodiceDifetto3 = ""
      ValoreDifetto3 = 0
      CodiceDifetto4 = ""
      ValoreDifetto4 = 0
      CodiceDifetto5 = ""
      ValoreDifetto5 = 0
      CodiceDifetto6 = ""
      ValoreDifetto6 = 0
      CodiceDifetto7 = ""
      ValoreDifetto7 = 0
      CodiceDifetto8 = ""
      ValoreDifetto8 = 0

      If If(ImpiantoSel, "").Trim <> "" Then
        ' Defects are summed over the year per code and description, largest QUANTITA first, so
        ' the slots below are filled in descending order; a code stored with two descriptions
        ' gives two rows and takes two slots.
        StrSql = "SELECT CODICEDIFETTO,DESCRIZIONEDIFETTO,SUM(QUANTITA)AS QUANTITA,SUM(QUANTITANONRECUPERATA)as QUANTITANONRECUPERATA"
        StrSql &= " FROM st_difprz"
        StrSql &= " WHERE ANNO=" & CStr(AnnoSel)
        StrSql &= " AND CENTRODILAVORO='" & ImpiantoSel.Replace("'", "''") & "'"
        StrSql &= " GROUP BY CODICEDIFETTO,DESCRIZIONEDIFETTO"
        StrSql &= " ORDER BY SUM(QUANTITA) DESC"
      Else
        StrSql = "SELECT CODICEDIFETTO,DESCRIZIONEDIFETTO,SUM(QUANTITA)AS QUANTITA,SUM(QUANTITANONRECUPERATA)as QUANTITANONRECUPERATA"
        StrSql &= " FROM st_difprz"
        StrSql &= " WHERE ANNO=" & CStr(AnnoSel)
        StrSql &= " AND LINEAPRODUZIONE ='" & LineaSel.Replace("'", "''") & "'"
        StrSql &= " GROUP BY CODICEDIFETTO,DESCRIZIONEDIFETTO"
        StrSql &= " ORDER BY SUM(QUANTITA) DESC"
      End If

      DataReader = Utility.GetIEnumerator(DBData, StrSql)
      If DataReader Is Nothing Then
        Throw New Exception("er_GetIEnumerator_" & StrSql)
      End If
      While DataReader.MoveNext
        ' The first seven rows fill slots 1 to 7, and every later row adds its quantity to slot 8,
        ' labelled Altri; ten defect rows fill slots 1 to 7, and slot 8 holds the sum of the 8th,
        ' 9th and 10th.
        Select Case ContaDifetto
          Case 0
            ' The slash is removed before the description is stored, so the same text appears in
            ' the pie chart labels and in the percentage table.
            CodiceDifetto1 = DataReader.Current.Item("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
            ValoreDifetto1 = DataReader.Current.Item("QUANTITA")
          Case 1
            CodiceDifetto2 = DataReader.Current.Item("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
            ValoreDifetto2 = DataReader.Current.Item("QUANTITA")
          Case 2
            CodiceDifetto3 = DataReader.Current.Item("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
            ValoreDifetto3 = DataReader.Current.Item("QUANTITA")
          Case 3
            CodiceDifetto4 = DataReader.Current.Item("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
            ValoreDifetto4 = DataReader.Current.Item("QUANTITA")
          Case 4
            CodiceDifetto5 = DataReader.Current.Item("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
            ValoreDifetto5 = DataReader.Current.Item("QUANTITA")
          Case 5
            CodiceDifetto6 = DataReader.Current.Item("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
            ValoreDifetto6 = DataReader.Current.Item("QUANTITA")
          Case 6
            CodiceDifetto7 = DataReader.Current.Item("DESCRIZIONEDIFETTO").ToString.Replace("/", "")
            ValoreDifetto7 = DataReader.Current.Item("QUANTITA")
          Case Else
            CodiceDifetto8 = "Altri"
            ValoreDifetto8 += DataReader.Current.Item("QUANTITA")
        End Select
        ContaDifetto += 1
        ' The total includes every row, also those folded into Altri, so the percentages of all
        ' eight slots add up to 100 when every slot is positive.
        TotValoreDifetti += DataReader.Current.Item("QUANTITA")

      End While

      Dim Table As Siberix.Report.Table.ITable
      Dim Row As Siberix.Report.Table.IRow
      Dim Cell As Siberix.Report.Table.ICell

      ' The month table gets a bottom border of its own because each cell draws only its left,
      ' right and top borders; without it the last row would stay open.
      Table = Container.AddTable
      Table.Spacings.Top = 70
      Table.Spacings.Bottom = 20
      Table.Spacings.Horizontal = 20
      Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      ' The header row is added first, then the data rows, and both use a first column of relative
      ' width 16 plus twelve of 7, so the month columns line up.
      GeneraReportPDF_Dati_Header(Table)
      ' The same Hashtables filled above are passed on, so the table shows exactly the months and
      ' quantities that the line chart uses.
      GeneraReportPDF_Dati_Dati(Table, ImpiantoProduzione, HashQuantitaProd, HashQuantitaControllata, HashQuantitaScarti, HashQuantitaRecuperati, HashQuantitaNonRecuperati)

      ' A second table holds the charts and the percentages side by side in a single row, 70 units
      ' below the month table.
      Table = Container.AddTable
      Table.Spacings.Top = 70
      Table.Spacings.Horizontal = 20
      Row = Table.AddRow()
      Cell = Row.AddCell
      ' The three cells of this row have relative widths 55, 28 and 17, which add up to 100: line
      ' chart, pie chart, then percentages.
      Cell.Width = New Siberix.Report.RelativeWidth(55)

      'creazione grafico 1 su lista di scarti lordi per grafico linee
      Dim ImmagineStr As String
      Dim mybmp As System.Drawing.Image
      Dim NewImage As System.Drawing.Bitmap
      Dim NewGraphics As System.Drawing.Graphics
      Dim recrDestination As System.Drawing.Rectangle
      Dim CurrImage As Siberix.Graphics.Image

      ' Unlike the pie chart below, this result is used without a check for an empty path; if the
      ' chart could not be saved, FromFile throws and the block ends in the catch with no charts
      ' or percentages.
      ImmagineStr = GeneraDocumentoPDF_Dati_Grafico1(LineaSel, HashScartiLordiAnno, MinValScartiLordi, MaxValScartiLordi)
      mybmp = System.Drawing.Bitmap.FromFile(ImmagineStr)
      ' The PNG is redrawn into a new 580 by 300 bitmap, the size the chart was rendered at, with
      ' high-quality interpolation and smoothing so the copy keeps its sharpness.
      NewImage = New System.Drawing.Bitmap(580, 300, mybmp.PixelFormat)
      NewGraphics = System.Drawing.Graphics.FromImage(NewImage)
      NewGraphics.PixelOffsetMode = Drawing.Drawing2D.PixelOffsetMode.HighQuality
      NewGraphics.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
      NewGraphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality
      recrDestination = New System.Drawing.Rectangle(0, 0, 580, 300)
      NewGraphics.DrawImage(mybmp, recrDestination)
      NewGraphics.Dispose()
      ' A bitmap loaded with FromFile keeps its file open until disposed, so it must be disposed
      ' before File.Delete can remove the temporary PNG; the copy in NewImage no longer depends on
      ' the file.
      mybmp.Dispose()
      System.IO.File.Delete(ImmagineStr)

      CurrImage = New Siberix.Graphics.Image(NewImage)
      ' Flate compression stores the image losslessly in the PDF, matching the PNG it came from.
      CurrImage.Preferences.Compressor = New Siberix.Graphics.Image.Compressors.FlateCompressor
      Cell.AddImage(CurrImage)

      'creazione grafico 2 su percentuale scarti lordi per grafico a torta
      Cell = Row.AddCell
      Cell.Width = New Siberix.Report.RelativeWidth(28)

      'creazione grafico 2 su lista di percentuale scarti lordi per grafico a torta
      ImmagineStr = GeneraDocumentoPDF_Dati_Grafico2(LineaSel, _
                                                     CodiceDifetto1, ValoreDifetto1, _
                                                     CodiceDifetto2, ValoreDifetto2, _
                                                     CodiceDifetto3, ValoreDifetto3, _
                                                     CodiceDifetto4, ValoreDifetto4, _
                                                     CodiceDifetto5, ValoreDifetto5, _
                                                     CodiceDifetto6, ValoreDifetto6, _
                                                     CodiceDifetto7, ValoreDifetto7, _
                                                     CodiceDifetto8, ValoreDifetto8)

      ' The pie is embedded only if its PNG was produced; otherwise the middle cell stays empty,
      ' and the percentage table is still added next to it.
      If ImmagineStr <> "" Then
        mybmp = System.Drawing.Bitmap.FromFile(ImmagineStr)
        ' The same read, copy, dispose and delete steps as for the line chart, at the pie's square
        ' size of 300 by 300.
        NewImage = New System.Drawing.Bitmap(300, 300, mybmp.PixelFormat)
        NewGraphics = System.Drawing.Graphics.FromImage(NewImage)
        NewGraphics.PixelOffsetMode = Drawing.Drawing2D.PixelOffsetMode.HighQuality
        NewGraphics.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
        NewGraphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality
        recrDestination = New System.Drawing.Rectangle(0, 0, 300, 300)
        NewGraphics.DrawImage(mybmp, recrDestination)
        NewGraphics.Dispose()
        mybmp.Dispose()
        System.IO.File.Delete(ImmagineStr)
        CurrImage = New Siberix.Graphics.Image(NewImage)
        CurrImage.Preferences.Compressor = New Siberix.Graphics.Image.Compressors.FlateCompressor
        Cell.AddImage(CurrImage)
      End If

      'creazione dettaglio percentuali sugli scarti lordi (il fonte dati è lo stesso del grafico a torta)
      Cell = Row.AddCell
      Cell.Width = New Siberix.Report.RelativeWidth(17)
      ' The percentage cell gets the same eight slots and total as the pie, so both show the same
      ' breakdown of defects.
      GeneraDocumentoPDF_Dati_PercentualiDifetti(Cell, _
                                                 CodiceDifetto1, ValoreDifetto1, _
                                                 CodiceDifetto2, ValoreDifetto2, _
                                                 CodiceDifetto3, ValoreDifetto3, _
                                                 CodiceDifetto4, ValoreDifetto4, _
                                                 CodiceDifetto5, ValoreDifetto5, _
                                                 CodiceDifetto6, ValoreDifetto6, _
                                                 CodiceDifetto7, ValoreDifetto7, _
                                                 CodiceDifetto8, ValoreDifetto8, _
                                                 TotValoreDifetti)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Writes the month title row: a blank label cell of relative width 16 and twelve month cells of
  ''' 7 each, 16 + 84 = 100, the same widths every data row uses so the columns stay aligned.
  ''' </summary>
  Private Sub GeneraReportPDF_Dati_Header(ByRef Table As Siberix.Report.Table.ITable)
    Dim CurrText As Siberix.Report.Text.IText
    Dim Row As Siberix.Report.Table.IRow
    Dim HeaderCell As Siberix.Report.Table.ICell

    Try
      ' The bisque background marks the header cells; the Excel header style uses the same colour.
      Dim BrushHeader As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(Drawing.Color.Bisque))
      Dim FontTitoloTable As New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold)
      Dim StyleTitoloTable As New Siberix.Report.Text.Style(FontTitoloTable, Siberix.Graphics.Brushes.Navy)

      Row = Table.AddRow()
      Row.Height = New Siberix.Report.FixedHeight(20)

      HeaderCell = Row.AddCell()
      HeaderCell.Width = New Siberix.Report.RelativeWidth(16)
      HeaderCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      HeaderCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      HeaderCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      HeaderCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
      HeaderCell.Paddings.Vertical = 1
      HeaderCell.Paddings.Horizontal = 5
      HeaderCell.Background.Brush = BrushHeader
      CurrText = HeaderCell.AddText()
      CurrText.Style = StyleTitoloTable
      CurrText.Alignment = Siberix.Report.TextAlignment.Left
      CurrText.AddContent(" ")

      ' Months run from 1 to 12 in column order, matching the month keys of the Hashtables read by
      ' the data rows below this header.
      For CurrMese As Integer = 1 To 12
        HeaderCell = Row.AddCell()
        HeaderCell.Width = New Siberix.Report.RelativeWidth(7)
        HeaderCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        HeaderCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        HeaderCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
        HeaderCell.Background.Brush = BrushHeader
        HeaderCell.Paddings.Vertical = 1
        HeaderCell.Paddings.Horizontal = 2
        HeaderCell.Background.Brush = BrushHeader
        CurrText = HeaderCell.AddText()
        CurrText.Style = StyleTitoloTable
        CurrText.Alignment = Siberix.Report.TextAlignment.Center
        Select Case CurrMese
          Case 1
            CurrText.AddContent("gennaio")
          Case 2
            CurrText.AddContent("febbraio")
          Case 3
            CurrText.AddContent("marzo")
          Case 4
            CurrText.AddContent("aprile")
          Case 5
            CurrText.AddContent("maggio")
          Case 6
            CurrText.AddContent("giugno")
          Case 7
            CurrText.AddContent("luglio")
          Case 8
            CurrText.AddContent("agosto")
          Case 9
            CurrText.AddContent("settembre")
          Case 10
            CurrText.AddContent("ottobre")
          Case 11
            CurrText.AddContent("novembre")
          Case 12
            CurrText.AddContent("dicembre")
        End Select
      Next

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Writes the body rows under the month header, one row per measure, each with a label cell and
  ''' twelve month cells. A cell stays blank when its month has no row or its value is not positive,
  ''' so zeros never print. Ppm values are a quantity divided by the produced quantity times
  ''' 1,000,000, printed with format N0, and the progressive rows divide running sums instead of the
  ''' month's own values.
  ''' </summary>
  Private Sub GeneraReportPDF_Dati_Dati(ByRef Table As Siberix.Report.Table.ITable, _
                                        ByVal Impianto As FunzioniAnagrafiche.ImpiantoProduzione, _
                                        ByVal HashQuantitaProd As Hashtable, _
                                        ByVal HashQuantitaControllata As Hashtable, _
                                        ByVal HashQuantitaScarti As Hashtable, _
                                        ByVal HashQuantitaRecuperati As Hashtable, _
                                        ByVal HashQuantitaNonRecuperati As Hashtable)
    Dim CurrText As Siberix.Report.Text.IText
    Dim Row As Siberix.Report.Table.IRow
    Dim BodyCell As Siberix.Report.Table.ICell

    Try
      Dim FontTitoloTable As New Siberix.Graphics.Font("Arial", 10)
      Dim StyleTitoloTable As New Siberix.Report.Text.Style(FontTitoloTable, Siberix.Graphics.Brushes.Navy)
      Dim FontTitoloTableSmall As New Siberix.Graphics.Font("Arial", 8)
      Dim StyleTitoloTableSmall As New Siberix.Report.Text.Style(FontTitoloTableSmall, Siberix.Graphics.Brushes.Navy)
      Dim FontCellData As New Siberix.Graphics.Font("Arial", 8)
      Dim StyleCellData As New Siberix.Report.Text.Style(FontCellData, Siberix.Graphics.Brushes.Black)

      Row = Table.AddRow()

      BodyCell = Row.AddCell()
      BodyCell.Width = New Siberix.Report.RelativeWidth(16)
      BodyCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
      BodyCell.Paddings.Vertical = 1
      BodyCell.Paddings.Horizontal = 5
      CurrText = BodyCell.AddText()
      CurrText.Style = StyleTitoloTable
      CurrText.Alignment = Siberix.Report.TextAlignment.Left
      CurrText.AddContent("Q.TA' PRODOTTA:")

      For Mese As Integer = 1 To 12
        BodyCell = Row.AddCell()
        BodyCell.Width = New Siberix.Report.RelativeWidth(7)
        BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
        BodyCell.Paddings.Vertical = 1
        BodyCell.Paddings.Horizontal = 5

        CurrText = BodyCell.AddText()
        CurrText.Style = StyleCellData
        CurrText.Alignment = Siberix.Report.TextAlignment.Right
        ' ContainsKey is tested first because indexing a Hashtable with a missing month returns
        ' Nothing; the comparison with 0 then hides months whose total is zero.
        If HashQuantitaProd.ContainsKey(Mese) AndAlso HashQuantitaProd(Mese) > 0 Then
          ' The value comes from the query row as an object; N0 prints it rounded to whole units
          ' with group separators, so 15000 shows as 15,000 in a culture that uses commas.
          CurrText.AddContent(Decimal.Parse(HashQuantitaProd(Mese)).ToString("N0"))
        Else
          CurrText.AddContent(" ")
        End If
      Next

      ' The controlled-quantity row appears only for a plant record with Controllo set; all other
      ' rows are always written, so the table has seven or eight data rows.
      If Impianto.Controllo Then
        '*** Gestione quantita' controllata ***
        Row = Table.AddRow()

        BodyCell = Row.AddCell()
        BodyCell.Width = New Siberix.Report.RelativeWidth(16)
        BodyCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
        BodyCell.Paddings.Vertical = 1
        BodyCell.Paddings.Horizontal = 5
        CurrText = BodyCell.AddText()
        CurrText.Style = StyleTitoloTable
        CurrText.Alignment = Siberix.Report.TextAlignment.Left
        CurrText.AddContent("Q.TA' CONTROLLATA:")

        For Mese As Integer = 1 To 12
          BodyCell = Row.AddCell()
          BodyCell.Width = New Siberix.Report.RelativeWidth(7)
          BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
          BodyCell.Paddings.Vertical = 1
          BodyCell.Paddings.Horizontal = 5

          CurrText = BodyCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Right
          If HashQuantitaControllata.ContainsKey(Mese) AndAlso HashQuantitaControllata(Mese) > 0 Then
            CurrText.AddContent(Decimal.Parse(HashQuantitaControllata(Mese)).ToString("N0"))
          Else
            CurrText.AddContent(" ")
          End If
        Next

      End If

      '*** Gestione dell'origine quantita' . Lordo e Netto ***
      Row = Table.AddRow()

      BodyCell = Row.AddCell()
      BodyCell.Width = New Siberix.Report.RelativeWidth(16)
      BodyCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
      BodyCell.Paddings.Vertical = 1
      BodyCell.Paddings.Horizontal = 5
      CurrText = BodyCell.AddText()
      CurrText.Style = StyleTitoloTable
      CurrText.Alignment = Siberix.Report.TextAlignment.Left
      ' Gross scrap is QUANTITASCARTI, counted before any recovery.
      CurrText.AddContent("Q.TA' SCARTO LORDO:")

      For Mese As Integer = 1 To 12
        BodyCell = Row.AddCell()
        BodyCell.Width = New Siberix.Report.RelativeWidth(7)
        BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
        BodyCell.Paddings.Vertical = 1
        BodyCell.Paddings.Horizontal = 5

        CurrText = BodyCell.AddText()
        CurrText.Style = StyleCellData
        CurrText.Alignment = Siberix.Report.TextAlignment.Right
        ' A month with zero scrap is left blank rather than showing 0, the same rule as for the
        ' produced row.
        If HashQuantitaScarti.ContainsKey(Mese) AndAlso HashQuantitaScarti(Mese) > 0 Then
          CurrText.AddContent(Decimal.Parse(HashQuantitaScarti(Mese)).ToString("N0"))
        Else
          CurrText.AddContent(" ")
        End If
      Next

      '*** Gestione scarti lordi ppm ***
      Row = Table.AddRow()

      BodyCell = Row.AddCell()
      BodyCell.Width = New Siberix.Report.RelativeWidth(16)
      BodyCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
      BodyCell.Paddings.Vertical = 1
      BodyCell.Paddings.Horizontal = 5
      CurrText = BodyCell.AddText()
      CurrText.Style = StyleTitoloTable
      CurrText.Alignment = Siberix.Report.TextAlignment.Left
      CurrText.AddContent("SCARTO LORDO (ppm):")

      For Mese As Integer = 1 To 12
        BodyCell = Row.AddCell()
        BodyCell.Width = New Siberix.Report.RelativeWidth(7)
        BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
        BodyCell.Paddings.Vertical = 1
        BodyCell.Paddings.Horizontal = 5

        CurrText = BodyCell.AddText()
        CurrText.Style = StyleCellData
        CurrText.Alignment = Siberix.Report.TextAlignment.Right
        If HashQuantitaScarti.ContainsKey(Mese) AndAlso HashQuantitaScarti(Mese) > 0 AndAlso HashQuantitaProd(Mese) <> 0 Then
          ' A month with scrap but nothing produced is left blank, as the ppm needs a produced
          ' quantity. Example: 45 / 15,000 * 1,000,000 prints 3,000.
          CurrText.AddContent(Decimal.Parse((HashQuantitaScarti(Mese) / HashQuantitaProd(Mese)) * 1000000).ToString("N0"))
        Else
          CurrText.AddContent(" ")
        End If
      Next

      '*** Gestione scarti lordi ppm progressivi ***
      Row = Table.AddRow()

      BodyCell = Row.AddCell()
      BodyCell.Width = New Siberix.Report.RelativeWidth(16)
      BodyCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
      BodyCell.Paddings.Vertical = 1
      BodyCell.Paddings.Horizontal = 5
      CurrText = BodyCell.AddText()
      CurrText.Style = StyleTitoloTableSmall
      CurrText.Alignment = Siberix.Report.TextAlignment.Left
      CurrText.AddContent("SCARTO LORDO PROG (ppm):")

      ' The running totals start at zero and grow month by month across all twelve columns, also
      ' through months that have no row.
      Dim TotScartoLordoProgr As Decimal = 0
      Dim TotProduzioneProgr As Decimal = 0

      For Mese As Integer = 1 To 12
        ' A month with no row reads as Nothing here, which late-bound addition treats as zero, so
        ' gaps do not break the running sums.
        TotScartoLordoProgr += HashQuantitaScarti(Mese)
        TotProduzioneProgr += HashQuantitaProd(Mese)
        BodyCell = Row.AddCell()
        BodyCell.Width = New Siberix.Report.RelativeWidth(7)
        BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
        BodyCell.Paddings.Vertical = 1
        BodyCell.Paddings.Horizontal = 5

        CurrText = BodyCell.AddText()
        CurrText.Style = StyleCellData
        CurrText.Alignment = Siberix.Report.TextAlignment.Right
        ' January with 20 of 10,000 prints 2,000; February with 40 of 30,000 adds up to 60 of
        ' 40,000 and prints 1,500, not February's own 1,333.
        If TotScartoLordoProgr > 0 AndAlso TotProduzioneProgr > 0 Then
          CurrText.AddContent(Decimal.Parse(TotScartoLordoProgr / TotProduzioneProgr * 1000000).ToString("N0"))
        Else
          CurrText.AddContent(" ")
        End If
      Next

      '*** Gestione dell'origine quantita' . Lordo e Netto ***
      Row = Table.AddRow()

      BodyCell = Row.AddCell()
      BodyCell.Width = New Siberix.Report.RelativeWidth(16)
      BodyCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
      BodyCell.Paddings.Vertical = 1
      BodyCell.Paddings.Horizontal = 5
      CurrText = BodyCell.AddText()
      CurrText.Style = StyleTitoloTable
      CurrText.Alignment = Siberix.Report.TextAlignment.Left
      ' Net scrap is QUANTITANONRECUPERATA, the part of the scrap that was not recovered.
      CurrText.AddContent("Q.TA' SCARTO NETTO:")

      For Mese As Integer = 1 To 12
        BodyCell = Row.AddCell()
        BodyCell.Width = New Siberix.Report.RelativeWidth(7)
        BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
        BodyCell.Paddings.Vertical = 1
        BodyCell.Paddings.Horizontal = 5

        CurrText = BodyCell.AddText()
        CurrText.Style = StyleCellData
        CurrText.Alignment = Siberix.Report.TextAlignment.Right
        If HashQuantitaNonRecuperati.ContainsKey(Mese) AndAlso HashQuantitaNonRecuperati(Mese) > 0 Then
          CurrText.AddContent(Decimal.Parse(HashQuantitaNonRecuperati(Mese)).ToString("N0"))
        Else
          CurrText.AddContent(" ")
        End If
      Next

      '*** Gestione scarti netti ppm ***
      Row = Table.AddRow()

      BodyCell = Row.AddCell()
      BodyCell.Width = New Siberix.Report.RelativeWidth(16)
      BodyCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
      BodyCell.Paddings.Vertical = 1
      BodyCell.Paddings.Horizontal = 5
      CurrText = BodyCell.AddText()
      CurrText.Style = StyleTitoloTable
      CurrText.Alignment = Siberix.Report.TextAlignment.Left
      CurrText.AddContent("SCARTO NETTO (ppm):")

      For Mese As Integer = 1 To 12
        BodyCell = Row.AddCell()
        BodyCell.Width = New Siberix.Report.RelativeWidth(7)
        BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
        BodyCell.Paddings.Vertical = 1
        BodyCell.Paddings.Horizontal = 5

        CurrText = BodyCell.AddText()
        CurrText.Style = StyleCellData
        CurrText.Alignment = Siberix.Report.TextAlignment.Right
        ' Net ppm uses the unrecovered quantity against production: 9 unrecovered out of 15,000
        ' produced prints 600.
        If HashQuantitaNonRecuperati.ContainsKey(Mese) AndAlso HashQuantitaNonRecuperati(Mese) > 0 AndAlso HashQuantitaProd(Mese) <> 0 Then
          CurrText.AddContent(Decimal.Parse((HashQuantitaNonRecuperati(Mese) / HashQuantitaProd(Mese)) * 1000000).ToString("N0"))
        Else
          CurrText.AddContent(" ")
        End If
      Next

      '*** Gestione scarti netti ppm progressivi ***
      Row = Table.AddRow()

      BodyCell = Row.AddCell()
      BodyCell.Width = New Siberix.Report.RelativeWidth(16)
      BodyCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
      BodyCell.Paddings.Vertical = 1
      BodyCell.Paddings.Horizontal = 5
      CurrText = BodyCell.AddText()
      CurrText.Style = StyleTitoloTableSmall
      CurrText.Alignment = Siberix.Report.TextAlignment.Left
      CurrText.AddContent("SCARTO NETTO PROG (ppm):")

      Dim TotScartoNettoProgr As Decimal = 0
      ' The production running total restarts at zero because the gross progressive loop above has
      ' already summed it over all twelve months.
      TotProduzioneProgr = 0

      For Mese As Integer = 1 To 12
        TotScartoNettoProgr += HashQuantitaNonRecuperati(Mese)
        TotProduzioneProgr += HashQuantitaProd(Mese)
        BodyCell = Row.AddCell()
        BodyCell.Width = New Siberix.Report.RelativeWidth(7)
        BodyCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        BodyCell.Alignment.Vertical = CType(5, Siberix.Report.Alignment)
        BodyCell.Paddings.Vertical = 1
        BodyCell.Paddings.Horizontal = 5

        CurrText = BodyCell.AddText()
        CurrText.Style = StyleCellData
        CurrText.Alignment = Siberix.Report.TextAlignment.Right
        ' Only months whose own net scrap is positive show a value, and the value is the running
        ' ratio; a month without net scrap stays blank even when earlier months had some.
        If HashQuantitaNonRecuperati.ContainsKey(Mese) AndAlso HashQuantitaNonRecuperati(Mese) > 0 Then
          CurrText.AddContent(Decimal.Parse(TotScartoNettoProgr / TotProduzioneProgr * 1000000).ToString("N0"))
        Else
          CurrText.AddContent(" ")
        End If
      Next

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Draws the monthly gross ppm as a blue line against a flat red target line, saves the chart as
  ''' a PNG in the temporary folder and returns its path, or an empty string after logging a
  ''' failure. The caller reads the file back and deletes it.
  ''' </summary>
  Private Function GeneraDocumentoPDF_Dati_Grafico1(ByVal LineaSel As String, _
                                                    ByVal HashScartiLordiAnno As SortedList, _
                                                    ByVal MinValScartiLordi As Decimal, _
                                                    ByVal MaxValScartiLordi As Decimal) As String
    Dim Chart As System.Web.UI.DataVisualization.Charting.Chart
    Dim SerieLinee As System.Web.UI.DataVisualization.Charting.Series
    Dim SerieTarghet As System.Web.UI.DataVisualization.Charting.Series
    Dim DataPunto As System.Web.UI.DataVisualization.Charting.DataPoint
    Dim Area As System.Web.UI.DataVisualization.Charting.ChartArea
    Dim StepValue As String
    Dim StepIntValue As String
    Dim PrimoSegnoIntValue As Boolean
    Dim ImageFilePath As String

    Try

      Chart = New System.Web.UI.DataVisualization.Charting.Chart
      Chart.Width = 580
      Chart.Height = 300
      Chart.ID = "Chart"

      SerieLinee = New System.Web.UI.DataVisualization.Charting.Series()
      SerieLinee.ChartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.Line
      SerieLinee.Name = "scarto lordo " & CStr(DateTime.Now.Year)
      SerieLinee.XValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.String
      SerieLinee.YValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.Double
      SerieLinee.Color = System.Drawing.Color.Blue

      'setto il valoe di riferimento per lo scarto lordo
      Dim TargetScartiLordiPPM As Integer = 3000
      ' A missing or blank TARGET_SCARTI_PPM keeps 3000; a value that does not convert to Integer
      ' throws, so no chart is saved and the method returns an empty string.
      If ListaParametri.ContainsKey("TARGET_SCARTI_PPM") AndAlso If(ListaParametri("TARGET_SCARTI_PPM"), "").Trim <> "" Then
        TargetScartiLordiPPM = ListaParametri("TARGET_SCARTI_PPM")
      End If
      SerieTarghet = New System.Web.UI.DataVisualization.Charting.Series()
      SerieTarghet.ChartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.Line
      ' The target value is shown in the series name, so the legend states the threshold the red
      ' line marks.
      SerieTarghet.Name = "targhet " & CStr(TargetScartiLordiPPM) & " (ppm)"
      SerieTarghet.XValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.String
      SerieTarghet.YValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.Double
      SerieTarghet.Color = System.Drawing.Color.Red

      ' The target series gets a point for every month from 1 to 12, and its points carry the
      ' month labels of the X axis; the data series gets points only for months present in
      ' HashScartiLordiAnno, so the line joins just the months that have data.
      For x As Integer = 1 To 12
        '*** prima serie prendo il targhet fisso
        DataPunto = New System.Web.UI.DataVisualization.Charting.DataPoint()
        DataPunto.SetValueXY(x, TargetScartiLordiPPM)
        Select Case x
          Case 1
            DataPunto.AxisLabel = "gennaio"
          Case 2
            DataPunto.AxisLabel = "febbraio"
          Case 3
            DataPunto.AxisLabel = "marzo"
          Case 4
            DataPunto.AxisLabel = "aprile"
          Case 5
            DataPunto.AxisLabel = "maggio"
          Case 6
            DataPunto.AxisLabel = "giugno"
          Case 7
            DataPunto.AxisLabel = "luglio"
          Case 8
            DataPunto.AxisLabel = "agosto"
          Case 9
            DataPunto.AxisLabel = "settembre"
          Case 10
            DataPunto.AxisLabel = "ottobre"
          Case 11
            DataPunto.AxisLabel = "novembre"
          Case 12
            DataPunto.AxisLabel = "dicembre"
        End Select
        SerieTarghet.Points.Add(DataPunto)

        '*** Seconda serie considero i valori di scarto lordo
        If HashScartiLordiAnno.ContainsKey(x) Then
          DataPunto = New System.Web.UI.DataVisualization.Charting.DataPoint()
          ' The SortedList value is the Decimal gross ppm stored by the data builder, and X is the
          ' month number, so both series share the 1-to-12 scale.
          DataPunto.SetValueXY(x, Decimal.Parse(HashScartiLordiAnno(x)))
          SerieLinee.Points.Add(DataPunto)
        End If
      Next

      Chart.Series.Add(SerieLinee)
      Chart.Series.Add(SerieTarghet)

      'imposto il bordo del chart
      Chart.BorderlineColor = System.Drawing.Color.Black
      Chart.BorderlineDashStyle = System.Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
      Chart.BorderlineWidth = 1

      ' The Y axis always starts at 0, so the step below is worked out from 0 up to the padded
      ' maximum.
      MinValScartiLordi = 0
      Area = New System.Web.UI.DataVisualization.Charting.ChartArea
      '*** Calcolo l'asse delle ordinate massima
      StepValue = CStr(Integer.Parse(Math.Round((MaxValScartiLordi - MinValScartiLordi) / 10)))
      StepIntValue = ""
      PrimoSegnoIntValue = True
      For Each Segno As Char In StepValue
        Dim appo_int As Integer = 0
        If PrimoSegnoIntValue Then
          appo_int = Integer.Parse(Segno) + 1
          PrimoSegnoIntValue = False
        End If
        StepIntValue &= CStr(appo_int)
      Next

      ''***Asse delle ordinate e asse delle ascisse***
      Area.AxisY.MajorGrid.LineColor = System.Drawing.Color.LightGray
      Area.AxisY.MajorGrid.LineDashStyle = System.Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
      ' The maximum adds one step on top of the padded maximum, 3,300 + 400 = 3,700 in the
      ' example, and the interval uses the same step, so gridlines fall on multiples of it from 0.
      Area.AxisY.Maximum = MaxValScartiLordi + StepIntValue
      Area.AxisY.Minimum = 0
      Area.AxisY.IntervalType = System.Web.UI.DataVisualization.Charting.DateTimeIntervalType.Number
      Area.AxisY.Interval = Integer.Parse(StepIntValue)

      '*** X AXIS ***
      Area.AxisX.Maximum = 12
      ' The X axis runs from month 1 to month 12 with one interval per month, matching the twelve
      ' target points and their labels.
      Area.AxisX.Minimum = 1
      Area.AxisX.IntervalType = System.Web.UI.DataVisualization.Charting.DateTimeIntervalType.Number
      Area.AxisX.Interval = 1
      Area.AxisX.MajorGrid.IntervalOffset = 1           'AllineoLE LINEE DI DIVISIONE
      Area.AxisX.MajorTickMark.IntervalOffset = 1
      Area.AxisX.MajorGrid.LineColor = System.Drawing.Color.LightGray
      Area.AxisX.MajorGrid.LineDashStyle = System.Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
      Area.AxisX.MajorGrid.LineWidth = 1

      ' Automatic label fitting lets the twelve month names shrink or wrap instead of overlapping
      ' on the 580-wide chart.
      Area.AxisX.IsLabelAutoFit = True
      Area.AxisY.IsLabelAutoFit = True

      Chart.ChartAreas.Add(Area)

      ' The name carries a unique suffix, so each run writes its own file.
      ' The PDF reads the image back from this path right after saving.
      ImageFilePath = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.CartellaTemporanei, "GENERIC") & "ReportScartiProd_" & LineaSel & "_" & Guid.NewGuid().ToString("N") & "_Grafico1.png"
      ' The PNG is saved at the chart's 580 by 300 size, the same size the caller redraws it at.
      Chart.SaveImage(ImageFilePath, System.Web.UI.DataVisualization.Charting.ChartImageFormat.Png)

      Return ImageFilePath
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Draws the eight defect slots as a pie chart, saves it as a PNG in the temporary folder and
  ''' returns its path, or an empty string after logging a failure. All eight points are always
  ''' added, so empty slots become zero-valued points with blank labels.
  ''' </summary>
  Private Function GeneraDocumentoPDF_Dati_Grafico2(ByVal LineaSel As String, _
                                                    ByVal NomeDifetto1 As String, ByVal ValoreDifetto1 As Decimal, _
                                                    ByVal NomeDifetto2 As String, ByVal ValoreDifetto2 As Decimal, _
                                                    ByVal NomeDifetto3 As String, ByVal ValoreDifetto3 As Decimal, _
                                                    ByVal NomeDifetto4 As String, ByVal ValoreDifetto4 As Decimal, _
                                                    ByVal NomeDifetto5 As String, ByVal ValoreDifetto5 As Decimal, _
                                                    ByVal NomeDifetto6 As String, ByVal ValoreDifetto6 As Decimal, _
                                                    ByVal NomeDifetto7 As String, ByVal ValoreDifetto7 As Decimal, _
                                                    ByVal NomeDifetto8 As String, ByVal ValoreDifetto8 As Decimal) As String
    Dim Chart As System.Web.UI.DataVisualization.Charting.Chart
    Dim SerieLinee As System.Web.UI.DataVisualization.Charting.Series
    Dim DataPunto As System.Web.UI.DataVisualization.Charting.DataPoint
    Dim Area As System.Web.UI.DataVisualization.Charting.ChartArea
    Dim ImageFilePath As String

    Try
      Chart = New System.Web.UI.DataVisualization.Charting.Chart
      Chart.Width = 300
      Chart.Height = 300
      Chart.ID = "Chart"

      SerieLinee = New System.Web.UI.DataVisualization.Charting.Series()
      SerieLinee.ChartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.Pie
      SerieLinee.Name = "scarto lordo " & CStr(DateTime.Now.Year)
      SerieLinee.XValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.String
      SerieLinee.YValueType = System.Web.UI.DataVisualization.Charting.ChartValueType.Double
      SerieLinee.Color = System.Drawing.Color.Blue

      ' The points follow slot order, largest total first and Altri last, so the slices appear in
      ' the same order as the rows of the percentage table.
      DataPunto = New System.Web.UI.DataVisualization.Charting.DataPoint()
      DataPunto.SetValueY(ValoreDifetto1)
      DataPunto.AxisLabel = NomeDifetto1
      SerieLinee.Points.Add(DataPunto)

      DataPunto = New System.Web.UI.DataVisualization.Charting.DataPoint()
      DataPunto.SetValueY(ValoreDifetto2)
      DataPunto.AxisLabel = NomeDifetto2
      SerieLinee.Points.Add(DataPunto)

      DataPunto = New System.Web.UI.DataVisualization.Charting.DataPoint()
      DataPunto.SetValueY(ValoreDifetto3)
      DataPunto.AxisLabel = NomeDifetto3
      SerieLinee.Points.Add(DataPunto)

      DataPunto = New System.Web.UI.DataVisualization.Charting.DataPoint()
      DataPunto.SetValueY(ValoreDifetto4)
      DataPunto.AxisLabel = NomeDifetto4
      SerieLinee.Points.Add(DataPunto)

      DataPunto = New System.Web.UI.DataVisualization.Charting.DataPoint()
      DataPunto.SetValueY(ValoreDifetto5)
      DataPunto.AxisLabel = NomeDifetto5
      SerieLinee.Points.Add(DataPunto)

      DataPunto = New System.Web.UI.DataVisualization.Charting.DataPoint()
      DataPunto.SetValueY(ValoreDifetto6)
      DataPunto.AxisLabel = NomeDifetto6
      SerieLinee.Points.Add(DataPunto)

      DataPunto = New System.Web.UI.DataVisualization.Charting.DataPoint()
      DataPunto.SetValueY(ValoreDifetto7)
      DataPunto.AxisLabel = NomeDifetto7
      SerieLinee.Points.Add(DataPunto)

      DataPunto = New System.Web.UI.DataVisualization.Charting.DataPoint()
      DataPunto.SetValueY(ValoreDifetto8)
      DataPunto.AxisLabel = NomeDifetto8
      SerieLinee.Points.Add(DataPunto)

      Chart.Series.Add(SerieLinee)

      'imposto il bordo del chart
      Chart.BorderlineColor = System.Drawing.Color.Black
      Chart.BorderlineDashStyle = System.Web.UI.DataVisualization.Charting.ChartDashStyle.Solid
      Chart.BorderlineWidth = 1

      ' A default chart area is enough here, since a pie has no axes to set up.
      Area = New System.Web.UI.DataVisualization.Charting.ChartArea
      Chart.ChartAreas.Add(Area)

      'salvo e restituisco la stringa di salvataggio della immagine stessa
      ImageFilePath = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.CartellaTemporanei, "GENERIC") & "ReportScartiProd_" & LineaSel & "_" & Guid.NewGuid().ToString("N") & "_Grafico2.png"
      ' The _Grafico2 suffix and a new Guid keep this file apart from the line chart's file, even
      ' for the same line.
      Chart.SaveImage(ImageFilePath, System.Web.UI.DataVisualization.Charting.ChartImageFormat.Png)

      Return ImageFilePath
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Adds a small two-column table of defect and percentage inside the given cell. Nothing is added
  ''' unless slot 1 has a name and a positive value; after that each slot becomes a row only if it
  ''' has both. Each percentage is the slot's value over TotValoreDifetti times 100, with two
  ''' decimals.
  ''' </summary>
  Private Sub GeneraDocumentoPDF_Dati_PercentualiDifetti(ByRef CellPrincipale As Siberix.Report.Table.ICell, _
                                                         ByVal NomeDifetto1 As String, ByVal ValoreDifetto1 As Decimal, _
                                                         ByVal NomeDifetto2 As String, ByVal ValoreDifetto2 As Decimal, _
                                                         ByVal NomeDifetto3 As String, ByVal ValoreDifetto3 As Decimal, _
                                                         ByVal NomeDifetto4 As String, ByVal ValoreDifetto4 As Decimal, _
                                                         ByVal NomeDifetto5 As String, ByVal ValoreDifetto5 As Decimal, _
                                                         ByVal NomeDifetto6 As String, ByVal ValoreDifetto6 As Decimal, _
                                                         ByVal NomeDifetto7 As String, ByVal ValoreDifetto7 As Decimal, _
                                                         ByVal NomeDifetto8 As String, ByVal ValoreDifetto8 As Decimal, _
                                                         ByVal TotValoreDifetti As Decimal)
    Dim CurrText As Siberix.Report.Text.IText
    Dim CurrCell As Siberix.Report.Table.ICell
    Dim CurrRow As Siberix.Report.Table.IRow

    Try
      Dim BrushHeader As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(Drawing.Color.Bisque))
      Dim FontTitoloTable As New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold)
      Dim StyleTitoloTable As New Siberix.Report.Text.Style(FontTitoloTable, Siberix.Graphics.Brushes.Navy)
      Dim FontCellData As New Siberix.Graphics.Font("Arial", 8)
      Dim StyleCellData As New Siberix.Report.Text.Style(FontCellData, Siberix.Graphics.Brushes.Black)

      ' Slot 1 holds the largest total, so if it is blank or not positive the whole table, header
      ' row included, is left out.
      If If(NomeDifetto1, "").Trim <> "" AndAlso ValoreDifetto1 > 0 Then
        Dim Table As Siberix.Report.Table.ITable
        Table = CellPrincipale.AddTable()
        Table.Spacings.Left = 5
        Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

        CurrRow = Table.AddRow()
        CurrRow.Height = New Siberix.Report.FixedHeight(20)

        CurrCell = CurrRow.AddCell()
        ' The description column takes 72 of the width and the percentage column 28, the same
        ' split for the header and for every row.
        CurrCell.Width = New Siberix.Report.RelativeWidth(72)
        CurrCell.Background.Brush = BrushHeader
        CurrCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CurrCell.Paddings.Vertical = 1
        CurrCell.Paddings.Horizontal = 5
        CurrText = CurrCell.AddText()
        CurrText.Style = StyleTitoloTable
        CurrText.Alignment = Siberix.Report.TextAlignment.Center
        CurrText.AddContent("Difetto")

        CurrCell = CurrRow.AddCell()
        CurrCell.Width = New Siberix.Report.RelativeWidth(28)
        CurrCell.Background.Brush = BrushHeader
        CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CurrCell.Paddings.Vertical = 1
        CurrCell.Paddings.Horizontal = 1
        CurrText = CurrCell.AddText()
        CurrText.Style = StyleTitoloTable
        CurrText.Alignment = Siberix.Report.TextAlignment.Center
        CurrText.AddContent("Valore %")

        ' This is the outer test again, so once the table exists slot 1 always gets a row.
        If If(NomeDifetto1, "").Trim <> "" AndAlso ValoreDifetto1 > 0 Then
          CurrRow = Table.AddRow()

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(72)
          CurrCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 5

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Left
          CurrText.AddContent(NomeDifetto1)

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(28)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 3

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Right
          ' Slot values of 30 and 10 with a total of 40 print 75.00% and 25.00%; the total
          ' includes slot 1's own value.
          CurrText.AddContent((ValoreDifetto1 / TotValoreDifetti * 100).ToString("N2") & "%")
        End If
        If If(NomeDifetto2, "").Trim <> "" AndAlso ValoreDifetto2 > 0 Then
          CurrRow = Table.AddRow()

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(72)
          CurrCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 5

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Left
          CurrText.AddContent(NomeDifetto2)

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(28)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 3

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Right
          CurrText.AddContent((ValoreDifetto2 / TotValoreDifetti * 100).ToString("N2") & "%")
        End If
        If If(NomeDifetto3, "").Trim <> "" AndAlso ValoreDifetto3 > 0 Then
          CurrRow = Table.AddRow()

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(72)
          CurrCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 5

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Left
          CurrText.AddContent(NomeDifetto3)

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(28)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 3

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Right
          CurrText.AddContent((ValoreDifetto3 / TotValoreDifetti * 100).ToString("N2") & "%")
        End If

        If If(NomeDifetto4, "").Trim <> "" AndAlso ValoreDifetto4 > 0 Then
          CurrRow = Table.AddRow()

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(72)
          CurrCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 5

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Left
          CurrText.AddContent(NomeDifetto4)

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(28)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 3

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Right
          CurrText.AddContent((ValoreDifetto4 / TotValoreDifetti * 100).ToString("N2") & "%")
        End If
        If If(NomeDifetto5, "").Trim <> "" AndAlso ValoreDifetto5 > 0 Then
          CurrRow = Table.AddRow()

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(72)
          CurrCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 5

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Left
          CurrText.AddContent(NomeDifetto5)

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(28)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 3

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Right
          CurrText.AddContent((ValoreDifetto5 / TotValoreDifetti * 100).ToString("N2") & "%")
        End If
        If If(NomeDifetto6, "").Trim <> "" AndAlso ValoreDifetto6 > 0 Then
          CurrRow = Table.AddRow()

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(72)
          CurrCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 5

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Left
          CurrText.AddContent(NomeDifetto6)

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(28)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 3

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Right
          CurrText.AddContent((ValoreDifetto6 / TotValoreDifetti * 100).ToString("N2") & "%")
        End If
        If If(NomeDifetto7, "").Trim <> "" AndAlso ValoreDifetto7 > 0 Then
          CurrRow = Table.AddRow()

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(72)
          CurrCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 5

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Left
          CurrText.AddContent(NomeDifetto7)

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(28)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 3

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Right
          CurrText.AddContent((ValoreDifetto7 / TotValoreDifetti * 100).ToString("N2") & "%")
        End If
        ' Slot 8 is Altri, and it is filled only when the defect query returned more than seven
        ' rows.
        If If(NomeDifetto8, "").Trim <> "" AndAlso ValoreDifetto8 > 0 Then
          CurrRow = Table.AddRow()

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(72)
          CurrCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 5

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Left
          CurrText.AddContent(NomeDifetto8)

          CurrCell = CurrRow.AddCell()
          CurrCell.Width = New Siberix.Report.RelativeWidth(28)
          CurrCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CurrCell.Paddings.Vertical = 1
          CurrCell.Paddings.Horizontal = 3

          CurrText = CurrCell.AddText()
          CurrText.Style = StyleCellData
          CurrText.Alignment = Siberix.Report.TextAlignment.Right
          CurrText.AddContent((ValoreDifetto8 / TotValoreDifetti * 100).ToString("N2") & "%")
        End If
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Builds the Excel version: a title row, then for the plant, or for each listed line, a spacer
  ''' row, the monthly quantity block, another spacer and a block with one row per defect code. Rows
  ''' go into Righe and per-cell styles into Cella, both handed to the sheet writer under the area
  ''' name ScartiProd. In the plant branch the period can be a day, a week, a month or a year,
  ''' depending on ModoClick.
  ''' </summary>
  Public Function GeneraReportExcel(ByVal AnnoSel As Integer, _
                                    ByVal MeseSel As String, _
                                    ByVal SettimanaSel As String, _
                                    ByVal GiornoSel As String, _
                                    ByVal ImpiantoSel As String, _
                                    ByVal LineaSel As String, _
                                    ByVal ModoClick As String) As String
    ' The file name set below carries only the day, so every run on the same day writes to the
    ' same path.
    Dim NomeFileExcel As String
    Dim DBAzienda As New Odbc.OdbcConnection

    Try
      DBAzienda.ConnectionString = Login.DBAziendaString
      DBAzienda.Open()

      '*** Definizioni dello stile ****
      NomeFileExcel = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.CartellaTemporanei, "GENERIC") & "ScartiProd_" & DateTime.Now.ToString("yyyyMMdd") & ".xls"

      '*** Produzione delle righe di indice ***
      Dim Righe As New ArrayList
      ' Cella keys are "row/column", built from ContaRighe and a column counter; Hashtable.Add
      ' throws on a key already used, so every helper must advance ContaRighe exactly once for
      ' each row it appends to Righe.
      Dim Cella As New Hashtable
      Dim ContaRighe As Integer = 0

      ' The title row takes row index 0, and every block after it starts at whatever index the
      ' counter has reached.
      GeneraExcel_Intestazione(Righe, Cella, ContaRighe, AnnoSel, MeseSel, SettimanaSel, GiornoSel, ImpiantoSel, ModoClick)

      Dim ContaColonne As Integer = 0
      Dim RigaDati As ArrayList = Nothing

      Dim CellProp As ExcelMaker.ExcelMaker.CellProperty
      CellProp = Nothing

      If If(ImpiantoSel, "").Trim <> "" Then
        ContaColonne = 0
        RigaDati = New ArrayList
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        ' A spacer row holds one blank cell with the plain Style entry, and it still uses up a row
        ' index.
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "Style"
        RigaDati.Add(" ")
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1
        Righe.Add(RigaDati)
        ContaRighe += 1

        ' The plant branch passes MultiLinea as False, so no line title row is written before the
        ' quantity block.
        GeneraExcel_DatiProd(Righe, Cella, ContaRighe, DBAzienda, AnnoSel, MeseSel, SettimanaSel, GiornoSel, ImpiantoSel, LineaSel, ModoClick, False)

        ContaColonne = 0
        RigaDati = New ArrayList
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "Style"
        RigaDati.Add(" ")
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1
        Righe.Add(RigaDati)
        ContaRighe += 1

        '*** Railizza il dettaglio del tipo difetto ***
        GeneraExcel_DatiDettScarti(Righe, Cella, ContaRighe, DBAzienda, AnnoSel, MeseSel, SettimanaSel, GiornoSel, ImpiantoSel, LineaSel, ModoClick)
      Else
        ' MultiLinea is True when the list has more than one element; each line block then starts
        ' with a title row that names the line.
        Dim MultiLinea As Boolean = LineaSel.Split(",").Count > 1

        For Each LineaElem As String In LineaSel.Split(",")
          ContaColonne = 0
          RigaDati = New ArrayList
          CellProp = New ExcelMaker.ExcelMaker.CellProperty
          CellProp.CellSpan = 0
          CellProp.RowSpan = 0
          CellProp.StyleName = "Style"
          RigaDati.Add(" ")
          Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
          ContaColonne += 1
          Righe.Add(RigaDati)
          ContaRighe += 1

          ' Each element of the list is queried on its own, so the sheet shows one quantity block
          ' and one defect block per line, in list order.
          GeneraExcel_DatiProd(Righe, Cella, ContaRighe, DBAzienda, AnnoSel, MeseSel, SettimanaSel, GiornoSel, ImpiantoSel, LineaElem, ModoClick, MultiLinea)

          ContaColonne = 0
          RigaDati = New ArrayList
          CellProp = New ExcelMaker.ExcelMaker.CellProperty
          CellProp.CellSpan = 0
          CellProp.RowSpan = 0
          CellProp.StyleName = "Style"
          RigaDati.Add(" ")
          Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
          ContaColonne += 1
          Righe.Add(RigaDati)
          ContaRighe += 1

          '*** Railizza il dettaglio del tipo difetto ***
          GeneraExcel_DatiDettScarti(Righe, Cella, ContaRighe, DBAzienda, AnnoSel, MeseSel, SettimanaSel, GiornoSel, ImpiantoSel, LineaElem, ModoClick)
        Next
      End If

      Dim ExcelMaker As New ExcelMaker.ExcelMaker
      Dim AreaDati, AreaApplyStyle As Hashtable
      Dim AreaIndex As ArrayList

      AreaDati = New Hashtable
      ' The same key, ScartiProd, is used for the rows, the cell styles and the index list of the
      ' sheet.
      AreaDati.Add("ScartiProd", Righe)

      AreaApplyStyle = New Hashtable
      AreaApplyStyle.Add("ScartiProd", Cella)

      AreaIndex = New ArrayList
      AreaIndex.Add("ScartiProd")

      '*** Definizione dei parametri per creare il file di output ***
      ExcelMaker.StyleCollection = GeneraExcel_CreaStile()
      ' The style names used in Cella come from this collection: StyleIntestazione, StyleHeader,
      ' Style and DecimalStyle.
      ExcelMaker.DataCollection = AreaDati
      ExcelMaker.IndexCollection = AreaIndex
      ExcelMaker.ApplyStyleCollection = AreaApplyStyle

      ' Every row and style entry is already in place, so the whole sheet is written to disk in
      ' this one call.
      ExcelMaker.GenerateFile(NomeFileExcel)

      DBAzienda.Close()

      Return Utility.CryptData(NomeFileExcel)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return ""
    Finally
      If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
    End Try
  End Function

  ''' <summary>
  ''' Returns the four named styles that the Excel helpers refer to by name, or Nothing after
  ''' logging an error. A name used in a CellProperty must match one of these names.
  ''' </summary>
  Private Function GeneraExcel_CreaStile() As ArrayList
    Try
      Dim WorksheetStyle As New ArrayList
      Dim StyleSheet As ExcelMaker.ExcelMaker.StyleSheet
      StyleSheet = Nothing

      '*** Stile per l'intestazione della tabella ***
      StyleSheet.Font.Color = Drawing.Color.Black
      ' All four styles use the same black Arial Unicode MS font; they differ only in bold,
      ' background and number format.
      StyleSheet.Font.Family = "Arial Unicode MS"
      StyleSheet.Font.Bold = True
      StyleSheet.Font.Enable = True
      StyleSheet.Name = "StyleIntestazione"
      WorksheetStyle.Add(StyleSheet)

      '*** Stile per l'intestazione della tabella ***
      StyleSheet = Nothing
      StyleSheet.Font.Color = Drawing.Color.Black
      StyleSheet.Font.Family = "Arial Unicode MS"
      StyleSheet.Font.Bold = True
      StyleSheet.Font.Enable = True
      ' The bisque background marks the month header row, the same colour as the PDF table header.
      StyleSheet.BackColor = Drawing.Color.Bisque
      StyleSheet.Name = "StyleHeader"
      WorksheetStyle.Add(StyleSheet)

      '*** Stile per la stampa dell'intestazione delle quantità ***
      StyleSheet = Nothing
      StyleSheet.Font.Color = Drawing.Color.Black
      StyleSheet.Font.Family = "Arial Unicode MS"
      StyleSheet.Font.Bold = False
      StyleSheet.Font.Enable = True
      StyleSheet.Name = "Style"
      WorksheetStyle.Add(StyleSheet)

      '*** Stile per la stampa delle quantità ***
      StyleSheet = Nothing
      ' DecimalStyle is the only style with a number format, and every month value cell,
      ' quantities and ppm alike, uses it.
      StyleSheet.NumberFormat = "General Number"
      StyleSheet.Font.Color = Drawing.Color.Black
      StyleSheet.Font.Family = "Arial Unicode MS"
      StyleSheet.Font.Bold = False
      StyleSheet.Font.Enable = True
      StyleSheet.Name = "DecimalStyle"
      WorksheetStyle.Add(StyleSheet)

      Return WorksheetStyle
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Appends the single title row, whose text depends on ModoClick; an unknown mode leaves only the
  ''' base text. It writes one cell at column 0 and advances ContaRighe by one.
  ''' </summary>
  Private Sub GeneraExcel_Intestazione(ByRef Righe As ArrayList, _
                                       ByRef Cella As Hashtable, _
                                       ByRef ContaRighe As Integer, _
                                       ByVal AnnoSel As Integer, _
                                       ByVal MeseSel As String, _
                                       ByVal SettimanaSel As String, _
                                       ByVal GiornoSel As String, _
                                       ByVal ImpiantoSel As String, _
                                       ByVal ModoClick As String)
    Try
      Dim ContaColonne As Integer = 0
      Dim RigaDati As New ArrayList
      Dim CellProp As ExcelMaker.ExcelMaker.CellProperty
      CellProp = New ExcelMaker.ExcelMaker.CellProperty
      ' A CellSpan of 10 is given to title rows only; every other cell in the sheet uses 0.
      CellProp.CellSpan = 10
      CellProp.RowSpan = 0
      CellProp.StyleName = "StyleIntestazione"

      Dim DatiIntestazione As String = "Dettagli scarti produzione"
      Select Case ModoClick
        Case "giorno"
          ' The day case shows the year, then the month and the day each padded to two digits, so
          ' month "3" and day "7" give the year followed by 0307.
          DatiIntestazione &= " in data:  " & CStr(AnnoSel) & MeseSel.ToString.PadLeft(2, "0") & GiornoSel.ToString.PadLeft(2, "0")
        Case "settimana"
          If If(SettimanaSel, "").Trim <> "" Then
            DatiIntestazione &= " Settimana:  " & SettimanaSel & " Anno: " & CStr(AnnoSel)
          End If
        Case "mese"
          If If(MeseSel, "").Trim <> "" Then
            DatiIntestazione &= " Mese:  " & MeseSel.ToString.PadLeft(2, "0") & " Anno: " & CStr(AnnoSel)
          End If
        ' An empty ModoClick is handled like "anno".
        Case "anno", ""
          ' CStr of the Integer year is never blank, so this branch always appends the year.
          If If(CStr(AnnoSel), "").Trim <> "" Then
            DatiIntestazione &= "  Anno: " & CStr(AnnoSel)
          End If
      End Select
      RigaDati.Add(DatiIntestazione)
      Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
      ContaColonne += 1
      Righe.Add(RigaDati)
      ContaRighe += 1
    Catch ex As Exception
      Utility.LogRecord(ex, "PWNET")
    End Try
  End Sub

  ''' <summary>
  ''' Appends the month header row, with a line title row before it when MultiLinea is set; each row
  ''' appended advances ContaRighe by one. Called with a blank line and False, it writes only the
  ''' month row, as the defect block does.
  ''' </summary>
  Private Sub GeneraExcel_Header(ByRef DBData As Odbc.OdbcConnection, _
                                 ByRef Righe As ArrayList, _
                                 ByRef Cella As Hashtable, _
                                 ByRef ContaRighe As Integer, _
                                 ByVal LineaSel As String, _
                                 ByVal MultiLinea As Boolean)
    Try
      Dim ContaColonne As Integer = 0
      Dim RigaDati As New ArrayList
      Dim CellProp As ExcelMaker.ExcelMaker.CellProperty
      CellProp = New ExcelMaker.ExcelMaker.CellProperty

      If MultiLinea Then
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 10
        CellProp.RowSpan = 0
        CellProp.StyleName = "StyleIntestazione"
        ' The title shows the line code and its description from the line table, looked up by
        ' CODICE.
        Dim ImpiantoProduzioneStr As String = "Linea produzione: " & LineaSel & " - " & CStr(Utility.GetCodeValue(DBData, "an_prz_linee", LineaSel, "CODICE", "DESCRIZIONE", True)) & ""
        RigaDati.Add(ImpiantoProduzioneStr)
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1
        Righe.Add(RigaDati)
        ContaRighe += 1
      End If

      ContaColonne = 0
      RigaDati = New ArrayList
      CellProp = New ExcelMaker.ExcelMaker.CellProperty
      CellProp.CellSpan = 0
      CellProp.RowSpan = 0
      CellProp.StyleName = "StyleHeader"
      ' The blank cell at column 0 sits above the row labels of the data rows below.
      RigaDati.Add(" ")
      Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
      ContaColonne += 1

      For CurrMese As Integer = 1 To 12
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "StyleHeader"
        Select Case CurrMese
          Case 1
            RigaDati.Add("gennaio")
          Case 2
            RigaDati.Add("febbraio")
          Case 3
            RigaDati.Add("marzo")
          Case 4
            RigaDati.Add("aprile")
          Case 5
            RigaDati.Add("maggio")
          Case 6
            RigaDati.Add("giugno")
          Case 7
            RigaDati.Add("luglio")
          Case 8
            RigaDati.Add("agosto")
          Case 9
            RigaDati.Add("settembre")
          Case 10
            RigaDati.Add("ottobre")
          Case 11
            RigaDati.Add("novembre")
          Case 12
            RigaDati.Add("dicembre")
        End Select
        ' Each month cell gets its own CellProperty, keyed by columns 1 to 12, after the blank
        ' label at column 0.
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1
      Next
      Righe.Add(RigaDati)
      ContaRighe += 1

    Catch ex As Exception
      Utility.LogRecord(ex, "PWNET")
    End Try
  End Sub

  ''' <summary>
  ''' Appends the Excel quantity block: the month header, then the produced, controlled when the
  ''' plant has Controllo, gross scrap, gross ppm, progressive gross ppm, net scrap, net ppm and
  ''' progressive net ppm rows. Unlike the PDF, every month cell holds a number, 0 where there is no
  ''' data, and ppm values are written as computed, without rounding.
  ''' </summary>
  Private Sub GeneraExcel_DatiProd(ByRef Righe As ArrayList, _
                                   ByRef Cella As Hashtable, _
                                   ByRef ContaRighe As Integer, _
                                   ByRef DBData As Odbc.OdbcConnection, _
                                   ByRef AnnoSel As String, _
                                   ByRef MeseSel As String, _
                                   ByRef SettimanaSel As String, _
                                   ByRef GiornoSel As String, _
                                   ByVal ImpiantoSel As String, _
                                   ByVal LineaSel As String, _
                                   ByVal ModoClick As String, _
                                   ByVal MultiLinea As Boolean)
    Try
      ' The header comes first so the month columns of every row below line up under its month
      ' names.
      GeneraExcel_Header(DBData, Righe, Cella, ContaRighe, LineaSel, MultiLinea)

      '*** Caricamento delle quantità che servono poi per il fonte dati dell'header della tabella ****
      Dim CentroDiLavoro As String = ""

      Dim HashQuantitaProd As New Hashtable
      Dim HashQuantitaControllata As New Hashtable
      Dim HashQuantitaScarti As New Hashtable
      Dim HashQuantitaRecuperati As New Hashtable
      Dim HashQuantitaNonRecuperati As New Hashtable

      Dim StrSql As String = ""
      Dim MesePart As String = Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.ColonnaData, TelnoVan.TelnoVan.DatePart.Month)

      If If(ImpiantoSel, "").Trim <> "" Then
        StrSql = "SELECT CENTRODILAVORO,ANNO," & MesePart & " AS MESE,"
        StrSql &= " SUM(QUANTITAPRODOTTA) as QUANTITAPRODOTTA,SUM(QUANTITACONTROLLATA) as QUANTITACONTROLLATA,SUM(QUANTITASCARTI) as QUANTITASCARTI,SUM(QUANTITARECUPERATA) as QUANTITARECUPERATA,SUM(QUANTITANONRECUPERATA) as QUANTITANONRECUPERATA"
        StrSql &= " FROM st_ordprz_scarti "
        StrSql &= " WHERE CENTRODILAVORO='" & ImpiantoSel.Replace("'", "''") & "'"
        Select Case ModoClick
          Case "giorno"
            If If(GiornoSel, "").Trim <> "" AndAlso If(MeseSel, "").Trim <> "" AndAlso If(AnnoSel, "").Trim <> "" Then
              ' DATA is compared with an unquoted number made of the year, a two-digit month and a
              ' two-digit day; CInt makes "03" and "3" give the same padded text.
              StrSql &= " AND DATA=" & AnnoSel & CStr(CInt(MeseSel)).PadLeft(2, "0") & CStr(CInt(GiornoSel)).PadLeft(2, "0")
            End If
          Case "settimana"
            If If(SettimanaSel, "").Trim <> "" Then
              ' The week filter pairs the week number with the year, so the same week number from
              ' another year is not included.
              StrSql &= " AND SETTIMANA=" & CStr(CInt(SettimanaSel)) & " AND ANNO=" & If(AnnoSel, "").Trim
            End If
          Case "mese"
            If If(MeseSel, "").Trim <> "" Then
              ' The month range runs from day 01 to day 31, which covers the last day of any
              ' month, since no valid day is higher.
              StrSql &= " AND DATA>=" & AnnoSel & CStr(CInt(MeseSel)).PadLeft(2, "0") & "01 AND Data<=" & AnnoSel & CStr(CInt(MeseSel)).PadLeft(2, "0") & "31"
            End If
          Case "anno", ""
            ' If ModoClick matches no case, or the chosen field is blank, no period filter is
            ' added and the plant's rows from every period are grouped by year and month.
            If If(AnnoSel, "").Trim <> "" Then
              StrSql &= " AND ANNO=" & If(AnnoSel, "").Trim
            End If
        End Select
        StrSql &= " GROUP BY CENTRODILAVORO,ANNO," & MesePart
      Else
        ' In the line branch only the year narrows the data; ModoClick does not change this query.
        StrSql = "SELECT LINEAPRODUZIONE,ANNO," & MesePart & " AS MESE, '' AS CENTRODILAVORO,"
        StrSql &= " SUM(QUANTITAPRODOTTA) as QUANTITAPRODOTTA,SUM(QUANTITACONTROLLATA) as QUANTITACONTROLLATA,SUM(QUANTITASCARTI) as QUANTITASCARTI,SUM(QUANTITARECUPERATA) as QUANTITARECUPERATA,SUM(QUANTITANONRECUPERATA) as QUANTITANONRECUPERATA"
        StrSql &= " FROM st_ordprz_scarti WHERE ANNO=" & AnnoSel
        StrSql &= " AND LINEAPRODUZIONE='" & LineaSel.Replace("'", "''") & "'"
        StrSql &= " GROUP BY LINEAPRODUZIONE,ANNO," & MesePart
      End If
      ' ORDER BY is appended after either branch, since both group by the same month expression.
      StrSql &= " ORDER BY ANNO," & MesePart

      ' The adapter fills an in-memory DataTable and the reader walks that copy, so no reader is
      ' left open on the shared connection.
      Dim DBAdapter As New Odbc.OdbcDataAdapter(StrSql, DBData)
      Dim DataTableApp As New DataTable
      DBAdapter.Fill(DataTableApp)
      Dim DataReader As IDataReader = DataTableApp.CreateDataReader

      While DataReader.Read()
        ' Add throws on a month already present; with a single year, week, month or day there is
        ' one row per month, but rows from several years would stop the block here and the catch
        ' would log it.
        HashQuantitaProd.Add(CInt(DataReader.Item("MESE")), DataReader.Item("QUANTITAPRODOTTA"))
        HashQuantitaControllata.Add(CInt(DataReader.Item("MESE")), DataReader.Item("QUANTITACONTROLLATA"))
        HashQuantitaScarti.Add(CInt(DataReader.Item("MESE")), DataReader.Item("QUANTITASCARTI"))
        HashQuantitaRecuperati.Add(CInt(DataReader.Item("MESE")), DataReader.Item("QUANTITARECUPERATA"))
        HashQuantitaNonRecuperati.Add(CInt(DataReader.Item("MESE")), DataReader.Item("QUANTITANONRECUPERATA"))
        ' Only the first row's plant is kept; in the line query it is the blank literal, so no
        ' plant lookup follows.
        If CentroDiLavoro.Trim = "" Then CentroDiLavoro = DataReader.Item("CENTRODILAVORO")
      End While
      DBAdapter.Fill(DataTableApp)
      '**** Se viene visualizzata la stampa degli scarti di un impianto allora lo recupera! ****
      Dim ImpiantoProduzione As FunzioniAnagrafiche.ImpiantoProduzione = Nothing
      If If(ImpiantoSel, "").Trim <> "" Then
        ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, ImpiantoSel)
        If If(ImpiantoProduzione.Codice, "").Trim = "" Then
          Throw New Exception("er_RecuperaCentroDiLavoro")
        End If
      ElseIf If(CentroDiLavoro, "").Trim <> "" Then
        ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, CentroDiLavoro)
        If If(ImpiantoProduzione.Codice, "").Trim = "" Then
          Throw New Exception("er_RecuperaCentroDiLavoro")
        End If
      End If

      '==========riga QUANTITA PRODOTTA==========
      Dim ContaColonne As Integer = 0
      Dim RigaDati As ArrayList
      RigaDati = New ArrayList
      Dim CellProp As ExcelMaker.ExcelMaker.CellProperty
      CellProp = New ExcelMaker.ExcelMaker.CellProperty
      CellProp.CellSpan = 0
      CellProp.RowSpan = 0
      CellProp.StyleName = "Style"
      RigaDati.Add("Q.TA' PRODOTTA:")
      Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
      ContaColonne += 1

      For Mese As Integer = 1 To 12
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "DecimalStyle"
        ' Missing months are written as 0 rather than left blank, so each data row always has
        ' twelve numeric cells.
        If HashQuantitaProd.ContainsKey(Mese) Then
          RigaDati.Add(Decimal.Parse(HashQuantitaProd(Mese)))
        Else
          RigaDati.Add(0)
        End If
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1
      Next

      Righe.Add(RigaDati)
      ContaRighe += 1

      '==========riga QUANTITA CONTROLLATA==========
      If ImpiantoProduzione.Controllo Then
        ' The controlled row appears only for a plant record with Controllo set, which changes how
        ' many rows the block adds.
        ContaColonne = 0
        RigaDati = New ArrayList
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "Style"
        RigaDati.Add("Q.TA' CONTROLLATA:")
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1

        For Mese As Integer = 1 To 12
          CellProp = New ExcelMaker.ExcelMaker.CellProperty
          CellProp.CellSpan = 0
          CellProp.RowSpan = 0
          CellProp.StyleName = "DecimalStyle"
          If HashQuantitaControllata.ContainsKey(Mese) Then
            RigaDati.Add(Decimal.Parse(HashQuantitaControllata(Mese)))
          Else
            RigaDati.Add(0)
          End If
          Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
          ContaColonne += 1
        Next

        Righe.Add(RigaDati)
        ContaRighe += 1
      End If

      '==========riga QUANTITA SCARTO LORDO==========
      ContaColonne = 0
      RigaDati = New ArrayList
      CellProp = New ExcelMaker.ExcelMaker.CellProperty
      CellProp.CellSpan = 0
      CellProp.RowSpan = 0
      CellProp.StyleName = "Style"
      RigaDati.Add("Q.TA' SCARTO LORDO:")
      Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
      ContaColonne += 1

      For Mese As Integer = 1 To 12
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "DecimalStyle"
        If HashQuantitaScarti.ContainsKey(Mese) Then
          RigaDati.Add(Decimal.Parse(HashQuantitaScarti(Mese)))
        Else
          RigaDati.Add(0)
        End If
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1
      Next
      Righe.Add(RigaDati)
      ContaRighe += 1

      '==========riga SCARTO LORDO PPM==========
      ContaColonne = 0
      RigaDati = New ArrayList
      CellProp = New ExcelMaker.ExcelMaker.CellProperty
      CellProp.CellSpan = 0
      CellProp.RowSpan = 0
      CellProp.StyleName = "Style"
      RigaDati.Add("SCARTO LORDO (ppm):")
      Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
      ContaColonne += 1

      For Mese As Integer = 1 To 12
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "DecimalStyle"
        ' The ppm is written unrounded as a Decimal; a month with no scrap or no production gets
        ' 0.
        If HashQuantitaScarti.ContainsKey(Mese) AndAlso HashQuantitaScarti(Mese) > 0 AndAlso HashQuantitaProd(Mese) <> 0 Then
          RigaDati.Add(Decimal.Parse((HashQuantitaScarti(Mese) / HashQuantitaProd(Mese)) * 1000000))
        Else
          RigaDati.Add(0)
        End If
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1
      Next
      Righe.Add(RigaDati)
      ContaRighe += 1

      '==========riga SCARTO LORDO PPM PROGRESSIVO==========
      ContaColonne = 0
      RigaDati = New ArrayList
      CellProp = New ExcelMaker.ExcelMaker.CellProperty
      CellProp.CellSpan = 0
      CellProp.RowSpan = 0
      CellProp.StyleName = "Style"
      RigaDati.Add("SCARTO LORDO PROG (ppm):")
      Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
      ContaColonne += 1

      Dim TotScartoLordoProgr As Decimal = 0
      Dim TotProduzioneProgr As Decimal = 0

      For Mese As Integer = 1 To 12
        ' Running sums over the twelve months; a missing month reads as Nothing and adds nothing.
        TotScartoLordoProgr += HashQuantitaScarti(Mese)
        TotProduzioneProgr += HashQuantitaProd(Mese)
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "DecimalStyle"
        ' 5 of 2,000 in the first month gives 2,500; adding 15 of 8,000 in the next gives 20 of
        ' 10,000, so that month shows 2,000.
        If TotScartoLordoProgr > 0 AndAlso TotProduzioneProgr > 0 Then
          RigaDati.Add(Decimal.Parse(TotScartoLordoProgr / TotProduzioneProgr * 1000000))
        Else
          RigaDati.Add(0)
        End If
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1
      Next
      Righe.Add(RigaDati)
      ContaRighe += 1

      '==========riga QUANTITA SCARTO NETTO==========
      ContaColonne = 0
      RigaDati = New ArrayList
      CellProp = New ExcelMaker.ExcelMaker.CellProperty
      CellProp.CellSpan = 0
      CellProp.RowSpan = 0
      CellProp.StyleName = "Style"
      RigaDati.Add("Q.TA' SCARTO NETTO:")
      Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
      ContaColonne += 1

      For Mese As Integer = 1 To 12
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "DecimalStyle"
        If HashQuantitaNonRecuperati.ContainsKey(Mese) Then
          RigaDati.Add(Decimal.Parse(HashQuantitaNonRecuperati(Mese)))
        Else
          RigaDati.Add(0)
        End If
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1
      Next
      Righe.Add(RigaDati)
      ContaRighe += 1

      '==========riga SCARTO NETTO PPM==========
      ContaColonne = 0
      RigaDati = New ArrayList
      CellProp = New ExcelMaker.ExcelMaker.CellProperty
      CellProp.CellSpan = 0
      CellProp.RowSpan = 0
      CellProp.StyleName = "Style"
      RigaDati.Add("SCARTO NETTO (ppm):")
      Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
      ContaColonne += 1

      For Mese As Integer = 1 To 12
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "DecimalStyle"
        If HashQuantitaNonRecuperati.ContainsKey(Mese) AndAlso HashQuantitaNonRecuperati(Mese) > 0 AndAlso HashQuantitaProd(Mese) <> 0 Then
          RigaDati.Add(Decimal.Parse((HashQuantitaNonRecuperati(Mese) / HashQuantitaProd(Mese)) * 1000000))
        Else
          RigaDati.Add(0)
        End If
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1
      Next
      Righe.Add(RigaDati)
      ContaRighe += 1

      '==========riga SCARTO NETTO PPM PROGRESSIVO==========
      ContaColonne = 0
      RigaDati = New ArrayList
      CellProp = New ExcelMaker.ExcelMaker.CellProperty
      CellProp.CellSpan = 0
      CellProp.RowSpan = 0
      CellProp.StyleName = "Style"
      RigaDati.Add("SCARTO NETTO PROG (ppm):")
      Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
      ContaColonne += 1

      Dim TotScartoNettoProgr As Decimal = 0
      ' The production running total is reset because the gross progressive loop has already
      ' summed it.
      TotProduzioneProgr = 0

      For Mese As Integer = 1 To 12
        TotScartoNettoProgr += HashQuantitaNonRecuperati(Mese)
        TotProduzioneProgr += HashQuantitaProd(Mese)
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "DecimalStyle"
        ' Unlike the PDF, a value is written for every month that has a row, as long as both
        ' running totals are positive.
        If HashQuantitaNonRecuperati.ContainsKey(Mese) AndAlso TotScartoNettoProgr > 0 AndAlso TotProduzioneProgr > 0 Then
          RigaDati.Add(Decimal.Parse(TotScartoNettoProgr / TotProduzioneProgr * 1000000))
        Else
          RigaDati.Add(0)
        End If
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1
      Next
      Righe.Add(RigaDati)
      ContaRighe += 1
    Catch ex As Exception
      Utility.LogRecord(ex, "PWNET")
    End Try
  End Sub

  ''' <summary>
  ''' Appends the defect detail: a month header row, then one row per defect code with its
  ''' description and the quantity for each month, 0 where the code has no data. Codes are first
  ''' collected into a Hashtable of per-month Hashtables, then written out.
  ''' </summary>
  Private Sub GeneraExcel_DatiDettScarti(ByRef Righe As ArrayList, _
                                         ByRef Cella As Hashtable, _
                                         ByRef ContaRighe As Integer, _
                                         ByRef DBData As Odbc.OdbcConnection, _
                                         ByRef AnnoSel As String, _
                                         ByVal MeseSel As String, _
                                         ByVal SettimanaSel As String, _
                                         ByVal GiornoSel As String, _
                                         ByVal ImpiantoSel As String, _
                                         ByVal LineaSel As String, _
                                         ByVal ModoClick As String)
    Try
      '*** Recupera il mese in funzione del tipo di db che stiamo usando ***
      GeneraExcel_Header(DBData, Righe, Cella, ContaRighe, "", False)

      Dim MesePart As String = Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.ColonnaData, TelnoVan.TelnoVan.DatePart.Month)
      Dim HashQuantita As New Hashtable
      Dim HashDescrizioniDifetto As New Hashtable
      Dim StrSql As String = ""

      If If(ImpiantoSel, "").Trim <> "" Then
        ' Month is part of the grouping here, so each row is one code and description in one
        ' month, and the totals are not summed over the whole period.
        StrSql = "SELECT CODICEDIFETTO,DESCRIZIONEDIFETTO,SUM(QUANTITA)AS QUANTITA,SUM(QUANTITANONRECUPERATA)as QUANTITANONRECUPERATA," & MesePart & " AS MESE"
        StrSql &= " FROM st_difprz "
        StrSql &= " WHERE CENTRODILAVORO='" & ImpiantoSel.Replace("'", "''") & "'"
        Select Case ModoClick
          Case "giorno"
            If If(GiornoSel, "").Trim <> "" AndAlso If(MeseSel, "").Trim <> "" AndAlso If(AnnoSel, "").Trim <> "" Then
              StrSql &= " AND DATA=" & AnnoSel & CStr(CInt(MeseSel)).PadLeft(2, "0") & CStr(CInt(GiornoSel)).PadLeft(2, "0")
            End If
          Case "settimana"
            If If(SettimanaSel, "").Trim <> "" Then
              StrSql &= " AND SETTIMANA=" & CStr(CInt(SettimanaSel)) & " AND ANNO=" & If(AnnoSel, "").Trim
            End If
          Case "mese"
            If If(MeseSel, "").Trim <> "" Then
              StrSql &= " AND DATA>=" & AnnoSel & CStr(CInt(MeseSel)).PadLeft(2, "0") & "01 AND Data<=" & AnnoSel & CStr(CInt(MeseSel)).PadLeft(2, "0") & "31"
            End If
          Case "anno", ""
            If If(AnnoSel, "").Trim <> "" Then
              StrSql &= " AND ANNO=" & If(AnnoSel, "").Trim
            End If
        End Select
        StrSql &= " GROUP BY CODICEDIFETTO,DESCRIZIONEDIFETTO," & MesePart
        StrSql &= " ORDER BY " & MesePart & ",CODICEDIFETTO"
      Else
        StrSql = "SELECT CODICEDIFETTO,DESCRIZIONEDIFETTO,SUM(QUANTITA)AS QUANTITA,SUM(QUANTITANONRECUPERATA)as QUANTITANONRECUPERATA," & MesePart & " AS MESE"
        ' As in the quantity block, the line branch filters only by year, not by the ModoClick
        ' period.
        StrSql &= " FROM st_difprz WHERE ANNO=" & AnnoSel
        StrSql &= " AND LINEAPRODUZIONE='" & LineaSel.Replace("'", "''") & "'"
        StrSql &= " GROUP BY CODICEDIFETTO,DESCRIZIONEDIFETTO," & MesePart
        StrSql &= " ORDER BY " & MesePart & ",CODICEDIFETTO"
      End If

      Dim DBAdapter As New Odbc.OdbcDataAdapter(StrSql, DBData)
      Dim DataTableApp As New DataTable
      DBAdapter.Fill(DataTableApp)
      Dim DataReader As IDataReader = DataTableApp.CreateDataReader

      While DataReader.Read()
        ' The first row seen for a code records its description and creates its month table; later
        ' rows add only months not yet present, so if a code appears under two descriptions in one
        ' month, the first row's quantity is kept.
        If HashQuantita.ContainsKey(DataReader.Item("CODICEDIFETTO")) Then
          Dim OggHash As Hashtable = HashQuantita(DataReader.Item("CODICEDIFETTO"))
          If Not OggHash.ContainsKey(Integer.Parse(DataReader.Item("MESE"))) Then
            OggHash.Add(Integer.Parse(DataReader.Item("MESE")), DataReader.Item("QUANTITA"))
          End If
        Else
          Dim OggHash As New Hashtable
          OggHash.Add(Integer.Parse(DataReader.Item("MESE")), DataReader.Item("QUANTITA"))
          HashQuantita.Add(DataReader.Item("CODICEDIFETTO"), OggHash)
          HashDescrizioniDifetto.Add(DataReader.Item("CODICEDIFETTO"), DataReader.Item("DESCRIZIONEDIFETTO"))
        End If
      End While
      ' The reader walks the in-memory DataTable, so closing it releases only the reader and
      ' leaves the connection open for the caller.
      DataReader.Close()

      ' Rows follow the Hashtable's enumeration order, which does not match the ORDER BY of the
      ' query.
      Dim ImprEnum As IEnumerator = HashQuantita.GetEnumerator
      While ImprEnum.MoveNext
        Dim ContaColonne As Integer = 0
        Dim RigaDati As New ArrayList
        Dim CellProp As ExcelMaker.ExcelMaker.CellProperty
        CellProp = New ExcelMaker.ExcelMaker.CellProperty
        CellProp.CellSpan = 0
        CellProp.RowSpan = 0
        CellProp.StyleName = "Style"
        ' Each code got its description when it was first seen, so the label cell is added on
        ' every row and the month values start at column 1.
        If HashDescrizioniDifetto.ContainsKey(ImprEnum.Current.key) Then
          RigaDati.Add(HashDescrizioniDifetto(ImprEnum.Current.key))
        End If
        Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
        ContaColonne += 1

        Dim HashMesi As Hashtable = CType(ImprEnum.Current.value, Hashtable)
        For Mese As Integer = 1 To 12
          CellProp = New ExcelMaker.ExcelMaker.CellProperty
          CellProp.CellSpan = 0
          CellProp.RowSpan = 0
          CellProp.StyleName = "DecimalStyle"
          ' Months with no data for this code are written as 0, so every defect row has twelve
          ' numeric cells.
          If HashMesi.ContainsKey(Mese) Then
            RigaDati.Add(Decimal.Parse(HashMesi(Mese)))
          Else
            RigaDati.Add(0)
          End If
          Cella.Add(CStr(ContaRighe) & "/" & CStr(ContaColonne), CellProp)
          ContaColonne += 1
        Next

        Righe.Add(RigaDati)
        ContaRighe += 1
      End While
    Catch ex As Exception
      Utility.LogRecord(ex, "PWNET")
    End Try
  End Sub

End Class
