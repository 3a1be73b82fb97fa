' Builds a landscape A4 PDF for one production line and returns the path of the written file. The
' PDF lists the line's open production orders, one row per order, each with its residual quantity,
' its internal lots and its missing components. StampaReportPDF opens the two ODBC connections and
' calls PDF. PDF sets up the section, picks a header layout from modStampa, adds the footer and
' then PDF_Body. PDF_Body nests an inner table that receives the repeating column titles from
' PDF_Body_Header and the order rows from PDF_Body_Dati, and the two must keep identical column
' widths. The constructor must run first because it fixes NumeroDecimali, modStampa and
' MostraCommessa, which every later method reads.
Imports PWReport
Imports System.Globalization

Public Class ReportLineaProduzioneConMancanti

  ''' <summary>
  ''' Passed unchanged to Utility and to every PWKernel helper; it also supplies both connection
  ''' strings, the company code used in the order query and the user name written to some log
  ''' records.
  ''' </summary>
  Private Login As TelnoVan.TelnoVan.StrutturaLogin
  Private Utility As TelnoVan.TelnoVan
  ''' <summary>
  ''' Filled once by the constructor from the "it" dictionary found at IndirizzoDictionary.
  ''' </summary>
  Private Language As Generic.Dictionary(Of String, String)
  ''' <summary>
  ''' Only the constructor reads these, for NUMERODECIMALI and MOSTRACOMMESSA.
  ''' </summary>
  Private ListaParametri, ListaFunzioni As Generic.Dictionary(Of String, String)

  ''' <summary>
  ''' All six helpers are built by the constructor with the same Login.
  ''' </summary>
  Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
  Private FunzioniControlloQualita As PWKernel.FunzioniControlloQualita
  Private FunzioniProdotti As PWKernel.FunzioniProdotti
  Private FunzioniDistintaBase As PWKernel.FunzioniDistintaBase
  Private FunzioniRichieste As PWKernel.FunzioniRichieste
  Private FunzioniLogistica As PWKernel.FunzioniLogistica
  ''' <summary>
  ''' Number of decimals for residual quantities, used as "N" &amp; NumeroDecimali. It defaults to
  ''' 0, so residuals print as whole numbers unless a dictionary sets it. With 2, a residual of
  ''' 1234.5 prints as 1,234.50 under a culture that uses comma grouping.
  ''' </summary>
  Private NumeroDecimali As Integer
  ''' <summary>
  ''' Chooses the header layout and how the product column is drawn. Only "SB" and "DORDAVIO" have
  ''' their own branches, and anything else follows the default path.
  ''' </summary>
  Private modStampa As String
  ''' <summary>
  ''' When True, a Commessa column of width 8 is added, and Consegna (-1), Prodotto (-5) and Residua
  ''' (-2) shrink to make room, so each row still totals 100.
  ''' </summary>
  Private MostraCommessa As Boolean

  ''' <summary>
  ''' No Try here, so a non-numeric NUMERODECIMALI or a MOSTRACOMMESSA that Boolean.Parse rejects
  ''' throws straight out of the constructor.
  ''' </summary>
  Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ListaParametriValue As Generic.Dictionary(Of String, String), ByVal ListaFunzioniValue As Generic.Dictionary(Of String, String),
                 ByVal IndirizzoDictionary As String, ByVal modStampaVal As String)
    Me.Login = LoginValue
    Me.Utility = New TelnoVan.TelnoVan(Me.Login)

    Me.ListaParametri = ListaParametriValue
    Me.ListaFunzioni = ListaFunzioniValue
    Me.NumeroDecimali = 0
    modStampa = modStampaVal

    ' Missing or blank keys leave the default of 0. Integer.Parse uses the current culture.
    If Me.ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (Me.ListaParametri("NUMERODECIMALI") & "").Trim <> "" Then Me.NumeroDecimali = Integer.Parse(Me.ListaParametri("NUMERODECIMALI"))
    ' Runs after the ListaParametri check, so ListaFunzioni wins when both are set. For example,
    ' "2" in ListaParametri and "3" in ListaFunzioni gives 3.
    If Me.ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (Me.ListaFunzioni("NUMERODECIMALI") & "").Trim <> "" Then Me.NumeroDecimali = Integer.Parse(Me.ListaFunzioni("NUMERODECIMALI"))
    MostraCommessa = False
    ' Boolean.Parse accepts "True" or "False" in any letter case once trimmed, and any other text
    ' throws. The setting is read from ListaParametri only.
    If Me.ListaParametri.ContainsKey("MOSTRACOMMESSA") AndAlso (Me.ListaParametri("MOSTRACOMMESSA") & "").Trim <> "" Then Me.MostraCommessa = Boolean.Parse((Me.ListaParametri("MOSTRACOMMESSA") & "").Trim)

    Me.FunzioniProdotti = New PWKernel.FunzioniProdotti(Me.Login)
    Me.FunzioniDistintaBase = New PWKernel.FunzioniDistintaBase(Me.Login)
    Me.FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Me.Login)
    Me.FunzioniRichieste = New PWKernel.FunzioniRichieste(Me.Login)
    Me.FunzioniLogistica = New PWKernel.FunzioniLogistica(Me.Login)
    Me.FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Me.Login)

    ' The language dictionary is always loaded for "it", whatever the user's setting.
    Me.Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")

  End Sub

  ''' <summary>
  ''' Returns the full path of the published PDF, or vbNullString when anything fails. Callers
  ''' should test for the empty result rather than catch exceptions.
  ''' </summary>
  Public Function StampaReportPDF(LineaProduzione As String, FiltraSettimana As String, FiltraAnno As String, Optional FiltraCommessa As String = "") As String
    Dim DBsys As New Odbc.OdbcConnection
    Dim DBData As New Odbc.OdbcConnection
    Try
      ' DBsys is opened on the company database string and DBData on the data database string.
      ' Both must open before the report is built.
      DBsys.ConnectionString = Me.Login.DBAziendaString
      DBsys.Open()
      DBData.ConnectionString = Me.Login.DBString
      DBData.Open()
      ' The file name depends only on the production line code, so every run for the same line
      ' targets the same path in the generic folder.
      Dim IndirizzoFile As String = Me.Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "ReportLineaProduzione_" & LineaProduzione & ".pdf"
      ' PDF logs its own exceptions and passes them on. Failures while building the report
      ' therefore reach the Catch below, and no path is returned.
      PDF(DBData, DBsys, IndirizzoFile, LineaProduzione, FiltraSettimana, FiltraAnno, FiltraCommessa)
      ' Closing here and again in Finally is harmless, because Finally only closes a connection
      ' that is not already Closed.
      DBsys.Close()
      DBData.Close()
      Return IndirizzoFile
    Catch ex As Exception
      ' An exception from PDF has already been logged at each lower level that rethrows it, so it
      ' gets one more record here before the empty path is returned.
      Me.Utility.LogRecord(ex, "PWNET")
      Return vbNullString
    Finally
      ' Runs on both success and failure, so neither connection stays open after the call.
      If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
    End Try
  End Function

  ''' <summary>
  ''' Nothing is written to disk until Publish at the end. If any earlier step throws, no file is
  ''' created or replaced at IndirizzoFile.
  ''' </summary>
  Private Sub PDF(ByRef DBsys As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByVal IndirizzoFile As String, LineaProduzione As String, FiltraSettimana As String, FiltraAnno As String, Optional FiltraCommessa As String = "")
    Try
      ' A single section holds header, footer and data container. Page size and orientation are
      ' set before any content is added.
      Dim _Report As New Siberix.Report.Report
      Dim Section As Siberix.Report.Section.ISection = _Report.AddSection()
      Section.PageSize = Siberix.Report.PageSizes.A4
      Section.PageOrientation = Siberix.Report.PageOrientation.Landscape

      Dim Titolo As String
      ' The description comes from an_prz_linee by CODICE. The trailing & "" turns a Nothing
      ' result into an empty string, so an unknown code yields a title like "L01 - ".
      Titolo = LineaProduzione & " - " & Me.Utility.GetCodeValue(DBData, "an_prz_linee", LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
      ' The 25-character cut applies to code plus description, before the prefix is added.
      ' Example: "L01 - Assemblaggio finale reparto B" (35 chars) becomes "Linea produzione: L01 -
      ' Assemblaggio finale..". This title is built only for the SB and DORDAVIO headers, and
      ' PDF_Header repeats the same rule on its own.
      If Titolo.Length > 25 Then
        Titolo = "Linea produzione: " & Titolo.Substring(0, 25) & ".."
      Else
        Titolo = "Linea produzione: " & Titolo
      End If
      ' SB and DORDAVIO use their own header layouts fed with Titolo. Any other value, including
      ' empty, uses PDF_Header. Matching is exact and case-sensitive.
      Select Case modStampa
        Case "SB"
          Dim RepSB As New PWKernel.Report(Me.Login)
          RepSB.SB_Header_O(DBsys, Section, Titolo, "", "", "")
        Case "DORDAVIO"
          Dim RepSB As New PWKernel.Report(Me.Login)
          RepSB.Dordavio_Header_O(DBsys, Section, Titolo, "", "", "")
        Case Else
          Me.PDF_Header(DBData, Section, LineaProduzione)
      End Select

      ' The footer is added for every modStampa value, and it also installs the section's page
      ' numbering.
      Me.PDF_Footer(Section, LineaProduzione, FiltraCommessa)

      ' All order data goes into this one container, which PDF_Body fills with the nested tables.
      Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
      Me.PDF_Body(DBData, Container, LineaProduzione, FiltraSettimana, FiltraAnno, FiltraCommessa)

      ' The PDF is written only after header, footer and body are complete. Any failure inside
      ' Publish is logged and rethrown like the others.
      _Report.Publish(IndirizzoFile, Siberix.Report.FileFormat.Pdf)
    Catch ex As Exception
      Me.Utility.LogRecord(ex, "PWNET")
      ' The bare Throw keeps the original exception and its stack, so StampaReportPDF receives the
      ' same error that was logged here.
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Failures here are only logged, so a report can still be published without a footer or page
  ''' numbers.
  ''' </summary>
  Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, LineaProduzione As String, Optional FiltraCommessa As String = "")
    Try
      Dim StyleTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

      '  Footer
      Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter()
      ' Repeat set to True puts the footer on every page of the section.
      Footer.Repeat = True
      Footer.Height = 15
      '    Numero di pagina
      Dim TestoFooter As Siberix.Report.Text.IText = Footer.AddText(20, -2.5)
      TestoFooter.Style = StyleTesto
      TestoFooter.Alignment = Siberix.Report.TextAlignment.Left
      ' The Commessa prefix is added whenever the filter is not exactly empty, and the value is
      ' not trimmed.
      If FiltraCommessa <> "" Then TestoFooter.AddContent("Commessa " & FiltraCommessa & " - ")
      ' The print date and time are taken when the report is built, through two separate reads of
      ' Date.Now.
      TestoFooter.AddContent("Linea produzione " & LineaProduzione & " -  Riservato e confidenziale -  Stampa del " & Date.Now.ToString("dd/MM/yyyy") & " Ora: " & Date.Now.ToString("HH:mm"))
      Dim PageNumbering As New Siberix.Report.Section.PageNumbering
      ' {0} and {1} are filled by the report library with the current page and the page count, as
      ' in "Pagina 2 di 5".
      PageNumbering.Template = "Pagina {0} di {1}"
      PageNumbering.Style = StyleTesto
      PageNumbering.OffsetY = 10
      ' Numbering is set to not continue from a previous section and not to skip the first page,
      ' so it starts on page one of this section.
      PageNumbering.Continue = False
      PageNumbering.SkipFirst = False
      Section.PageNumbering = PageNumbering
    Catch ex As Exception
      ' This log record uses the user name as its source, while the body methods use "PWNET".
      Me.Utility.LogRecord(ex, Me.Login.Utente)
    End Try
  End Sub
  ''' <summary>
  ''' Default header, used only when modStampa is neither SB nor DORDAVIO. It shows the line code
  ''' and description as the title.
  ''' </summary>
  Private Sub PDF_Header(ByRef DBData As Odbc.OdbcConnection, ByRef Section As Siberix.Report.Section.ISection, LineaProduzione As String)
    Try
      ' Italic is switched on after the font is created, so the title is bold italic 16 pt Arial.
      Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black) : StyleTitolo.Font.Italic = True
      Dim StyleTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
      Dim StyleDescEst As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)

      '  Header
      Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader()
      ' Repeat set to True places the title band on every page, with a height of 50 reserved for
      ' it.
      Header.Repeat = True
      Header.Height = 50

      Dim TitoloSX As Siberix.Report.Text.IText = Header.AddText(120, 20)
      TitoloSX.Style = StyleTitolo
      TitoloSX.Alignment = Siberix.Report.TextAlignment.Left
      Dim Titolo As String
      ' Same code-plus-description lookup and 25-character cut as in PDF. If that rule changes,
      ' both places need to change together.
      Titolo = LineaProduzione & " - " & Me.Utility.GetCodeValue(DBData, "an_prz_linee", LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
      If Titolo.Length > 25 Then
        Titolo = "Linea produzione: " & Titolo.Substring(0, 25) & ".."
      Else
        Titolo = "Linea produzione: " & Titolo
      End If
      TitoloSX.AddContent(Titolo)

    Catch ex As Exception
      ' On failure the section simply has no header, and the report goes on.
      Me.Utility.LogRecord(ex, Me.Login.Utente)
    End Try
  End Sub
  ''' <summary>
  ''' The outer table is a one-row, one-cell wrapper at full relative width, and the real grid is
  ''' the inner TableDatiLotto. Both the column header and the data rows are added to that inner
  ''' table.
  ''' </summary>
  Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByRef Container As Siberix.Report.IContainer, LineaProduzione As String, FiltraSettimana As String, FiltraAnno As String, Optional FiltraCommessa As String = "")
    Try
      Dim StyleTestoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
      Dim StyleTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

      '  Tabella per il contenuto
      Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable()
      ' The spacing applies to the outer wrapper table only, and the inner grid keeps its own
      ' settings.
      TablePrincipale.Spacings.Vertical = 25
      TablePrincipale.Spacings.Horizontal = 15
      '    colonna dx Testata
      Dim RigaTablePrincipale As Siberix.Report.Table.IRow = TablePrincipale.AddRow()
      Dim CellaTabellaPrincipale As Siberix.Report.Table.ICell = RigaTablePrincipale.AddCell()
      CellaTabellaPrincipale.Width = New Siberix.Report.RelativeWidth(100)
      ' The bottom border of the inner table closes the grid under its last order row.
      Dim TableDatiLotto As Siberix.Report.Table.ITable = CellaTabellaPrincipale.AddTable()

      TableDatiLotto.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

      ' The inner table's divider is a bordered 15-point cell with the centred "continue on next
      ' page" notice. Inner is set to True, so it is drawn within the table.
      Dim Divider As Siberix.Report.Table.IDivider = TableDatiLotto.Divider
      Divider.Height = New Siberix.Report.FixedHeight(15)
      Divider.Inner = True
      Dim CellaDivider As Siberix.Report.Table.ICell = Divider.AddCell()
      CellaDivider.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellaDivider.Alignment.Vertical = Siberix.Report.Alignment.Middle
      Dim TestoDivider As Siberix.Report.Text.IText = CellaDivider.AddText()
      TestoDivider.Style = StyleTesto
      TestoDivider.Alignment = Siberix.Report.TextAlignment.Center
      TestoDivider.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

      ' The header must be added before the data rows so that it is the table's repeating header.
      ' The column widths in the two methods must stay in step.
      Me.PDF_Body_Header(TableDatiLotto)
      Me.PDF_Body_Dati(DBData, TableDatiLotto, LineaProduzione, FiltraSettimana, FiltraAnno, FiltraCommessa)

    Catch ex As Exception
      Me.Utility.LogRecord(ex, "PWNET")
      Throw
    End Try
  End Sub
  ''' <summary>
  ''' Builds the column titles as a nested table inside the inner table's header cell. Relative
  ''' widths total 100 in both layouts: 4+2+6+8+23+10+7+7+31+2 without Commessa, and
  ''' 4+2+6+7+8+18+10+5+7+31+2 with it.
  ''' </summary>
  Private Sub PDF_Body_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
    Try
      Dim StyleTestoBoldBig As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
      ' Every title cell gets this gray background except the last, narrow priority column.
      Dim CellaColore As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(Drawing.Color.LightGray))

      ' Repeat set to True redraws the column titles at the top of each page that the inner table
      ' spans.
      TablePrincipale.Header.Repeat = True
      Dim CellaHeader As Siberix.Report.Table.ICell
      CellaHeader = TablePrincipale.Header.AddCell
      Dim TablePrincipaleHeader As Siberix.Report.Table.ITable
      TablePrincipaleHeader = CellaHeader.AddTable()

      Dim RowPrincipaleHeader As Siberix.Report.Table.IRow
      Dim CellRowPrincipaleHeader As Siberix.Report.Table.ICell
      Dim RelWidth As Integer = 0
      Dim Text As Siberix.Report.Text.IText

      ' Each title cell gets a top and left border. Only Mancanti also gets a right border, which
      ' closes the bordered area before the unbordered priority column.
      RowPrincipaleHeader = TablePrincipaleHeader.AddRow
      CellRowPrincipaleHeader = RowPrincipaleHeader.AddCell
      CellRowPrincipaleHeader.Background.Brush = CellaColore
      CellRowPrincipaleHeader.Width = New Siberix.Report.RelativeWidth(4)
      CellRowPrincipaleHeader.Paddings.Vertical = 1
      CellRowPrincipaleHeader.Paddings.Horizontal = 1
      CellRowPrincipaleHeader.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellRowPrincipaleHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellRowPrincipaleHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Text = CellRowPrincipaleHeader.AddText
      Text.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Text.Style = StyleTestoBoldBig
      Text.AddContent("Anno")
      CellRowPrincipaleHeader = RowPrincipaleHeader.AddCell
      CellRowPrincipaleHeader.Background.Brush = CellaColore
      CellRowPrincipaleHeader.Width = New Siberix.Report.RelativeWidth(2)
      CellRowPrincipaleHeader.Paddings.Vertical = 1
      CellRowPrincipaleHeader.Paddings.Horizontal = 1
      CellRowPrincipaleHeader.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellRowPrincipaleHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellRowPrincipaleHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Text = CellRowPrincipaleHeader.AddText
      Text.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Text.Style = StyleTestoBoldBig
      Text.AddContent("S.")
      CellRowPrincipaleHeader = RowPrincipaleHeader.AddCell
      CellRowPrincipaleHeader.Background.Brush = CellaColore
      CellRowPrincipaleHeader.Width = New Siberix.Report.RelativeWidth(6)
      CellRowPrincipaleHeader.Paddings.Vertical = 1
      CellRowPrincipaleHeader.Paddings.Horizontal = 1
      CellRowPrincipaleHeader.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellRowPrincipaleHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellRowPrincipaleHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Text = CellRowPrincipaleHeader.AddText
      Text.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Text.Style = StyleTestoBoldBig
      Text.AddContent("N. Ord.")
      CellRowPrincipaleHeader = RowPrincipaleHeader.AddCell
      CellRowPrincipaleHeader.Background.Brush = CellaColore
      ' The Consegna width is 8, or 7 when Commessa is shown, matching the date cell in
      ' PDF_Body_Dati.
      RelWidth = 8
      If MostraCommessa Then RelWidth -= 1
      CellRowPrincipaleHeader.Width = New Siberix.Report.RelativeWidth(RelWidth)
      CellRowPrincipaleHeader.Paddings.Vertical = 1
      CellRowPrincipaleHeader.Paddings.Horizontal = 1
      CellRowPrincipaleHeader.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellRowPrincipaleHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellRowPrincipaleHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Text = CellRowPrincipaleHeader.AddText
      Text.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Text.Style = StyleTestoBoldBig
      Text.AddContent("Consegna")
      ' The Commessa title exists only with MostraCommessa, just as the matching data cell does.
      If Me.MostraCommessa = True Then
        CellRowPrincipaleHeader = RowPrincipaleHeader.AddCell
        CellRowPrincipaleHeader.Background.Brush = CellaColore
        CellRowPrincipaleHeader.Width = New Siberix.Report.RelativeWidth(8)
        CellRowPrincipaleHeader.Paddings.Vertical = 1
        CellRowPrincipaleHeader.Paddings.Horizontal = 1
        CellRowPrincipaleHeader.Alignment.Vertical = Siberix.Report.Alignment.Bottom
        CellRowPrincipaleHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellRowPrincipaleHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Text = CellRowPrincipaleHeader.AddText
        Text.Alignment.Horizontal = Siberix.Report.Alignment.Around
        Text.Style = StyleTestoBoldBig
        Text.AddContent("Commessa")
      End If
      CellRowPrincipaleHeader = RowPrincipaleHeader.AddCell
      CellRowPrincipaleHeader.Background.Brush = CellaColore
      ' The Prodotto width is 23, or 18 with Commessa. In DORDAVIO mode the data rows split this
      ' same width into a code cell and a description cell.
      RelWidth = 23
      If MostraCommessa Then RelWidth -= 5
      CellRowPrincipaleHeader.Width = New Siberix.Report.RelativeWidth(RelWidth)
      CellRowPrincipaleHeader.Paddings.Vertical = 1
      CellRowPrincipaleHeader.Paddings.Horizontal = 1
      CellRowPrincipaleHeader.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellRowPrincipaleHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellRowPrincipaleHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Text = CellRowPrincipaleHeader.AddText
      Text.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Text.Style = StyleTestoBoldBig
      Text.AddContent("Prodotto")
      CellRowPrincipaleHeader = RowPrincipaleHeader.AddCell
      CellRowPrincipaleHeader.Background.Brush = CellaColore
      ' The Quantità title is 10 wide because it sits over two data cells: unit of measure (3) and
      ' quantity (7).
      CellRowPrincipaleHeader.Width = New Siberix.Report.RelativeWidth(10)
      CellRowPrincipaleHeader.Paddings.Vertical = 1
      CellRowPrincipaleHeader.Paddings.Horizontal = 1
      CellRowPrincipaleHeader.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellRowPrincipaleHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellRowPrincipaleHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Text = CellRowPrincipaleHeader.AddText
      Text.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Text.Style = StyleTestoBoldBig
      Text.AddContent("Quantità")

      CellRowPrincipaleHeader = RowPrincipaleHeader.AddCell
      CellRowPrincipaleHeader.Background.Brush = CellaColore
      ' The Residua width is 7, or 5 with Commessa, matching the residual cell in the data rows.
      RelWidth = 7
      If MostraCommessa Then RelWidth -= 2
      CellRowPrincipaleHeader.Width = New Siberix.Report.RelativeWidth(RelWidth)
      CellRowPrincipaleHeader.Paddings.Vertical = 1
      CellRowPrincipaleHeader.Paddings.Horizontal = 1
      CellRowPrincipaleHeader.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellRowPrincipaleHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellRowPrincipaleHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Text = CellRowPrincipaleHeader.AddText
      Text.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Text.Style = StyleTestoBoldBig
      Text.AddContent("Residua")


      CellRowPrincipaleHeader = RowPrincipaleHeader.AddCell
      CellRowPrincipaleHeader.Background.Brush = CellaColore
      CellRowPrincipaleHeader.Width = New Siberix.Report.RelativeWidth(7)
      CellRowPrincipaleHeader.Paddings.Vertical = 1
      CellRowPrincipaleHeader.Paddings.Horizontal = 1
      CellRowPrincipaleHeader.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellRowPrincipaleHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellRowPrincipaleHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Text = CellRowPrincipaleHeader.AddText
      Text.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Text.Style = StyleTestoBoldBig
      Text.AddContent("Lotto")

      CellRowPrincipaleHeader = RowPrincipaleHeader.AddCell
      CellRowPrincipaleHeader.Background.Brush = CellaColore
      CellRowPrincipaleHeader.Width = New Siberix.Report.RelativeWidth(31)
      CellRowPrincipaleHeader.Paddings.Vertical = 1
      CellRowPrincipaleHeader.Paddings.Horizontal = 1
      CellRowPrincipaleHeader.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellRowPrincipaleHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellRowPrincipaleHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellRowPrincipaleHeader.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Text = CellRowPrincipaleHeader.AddText
      Text.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Text.Style = StyleTestoBoldBig
      Text.AddContent("Mancanti")

      ' The priority column carries a blank title. It has no background and no border, so the "!"
      ' marks in the data rows stand outside the grid.
      CellRowPrincipaleHeader = RowPrincipaleHeader.AddCell
      CellRowPrincipaleHeader.Width = New Siberix.Report.RelativeWidth(2)
      CellRowPrincipaleHeader.Paddings.Vertical = 1
      CellRowPrincipaleHeader.Paddings.Horizontal = 1
      CellRowPrincipaleHeader.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      Text = CellRowPrincipaleHeader.AddText
      Text.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Text.Style = StyleTestoBoldBig
      Text.AddContent(" ")

    Catch ex As Exception
      Me.Utility.LogRecord(ex, "PWNET")
    End Try
  End Sub
  Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, LineaProduzione As String, FiltraSettimana As String, FiltraAnno As String, Optional FiltraCommessa As String = "")
    Try

      ' Each order row gets one table row whose cells follow the title order from PDF_Body_Header.
      ' The SQL placeholders are positional, so each ParametriQuery.Add must be in the same order
      ' as the ? it fills.
      Dim TestataLotto As New PWKernel.FunzioniControlloQualita.TestataLotto

      Dim CellaColoreG As New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.LightGray)
      Dim CellaColoreB As New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.Bisque)
      Dim StyleTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
      Dim StyleTestoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

      Dim RelWidth As Integer = 0
      Dim SettimanaAppoggio As String = ""
      ' These sums cover every order row the loop processes.
      Dim QuantitaInOrdineSet As Decimal = 0
      Dim QuantitaResiduaSet As Decimal = 0
      Dim ParametriQuery As New List(Of String)
      ' Rows whose DITTA is null or empty are included along with the current company's rows. Only
      ' rows with STATO null or empty are selected.
      Dim QueryOrd As String = "SELECT * FROM dt_ordprz WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
      ParametriQuery.Add(Me.Login.Azienda & "")

      ' Only orders for the requested production line are selected.
      QueryOrd += " AND LINEAPRODUZIONE=?"
      ParametriQuery.Add(LineaProduzione & "")
      ' Orders whose STATOORDINE is 'F' are never fetched.
      QueryOrd += " AND STATOORDINE<>'F'"

      ' The week filter applies only when both week and year are non-blank, and a single one is
      ' ignored. For week 12 of year N, it keeps weeks 1 to 12 of N and every week of earlier
      ' years. The three values are added as week, year, year to match the three placeholders.
      If (FiltraSettimana & "").Trim <> "" And (FiltraAnno & "").Trim <> "" Then
        QueryOrd += " AND ((SETTIMANA<=? AND ANNO=?) OR ANNO<?)"
        ParametriQuery.Add(FiltraSettimana)
        ParametriQuery.Add(FiltraAnno)
        ParametriQuery.Add(FiltraAnno)
      End If

      ' The commessa filter is added only when FiltraCommessa is non-blank after trimming.
      If (FiltraCommessa & "").Trim <> "" Then
        QueryOrd += "AND CODICECOMMESSA=?"
        ParametriQuery.Add(FiltraCommessa)
      End If

      ' Rows come out grouped by year and week, then by requested delivery date, then by order
      ' number, and the table keeps this order.
      QueryOrd += " ORDER BY ANNO,SETTIMANA,DATACONSEGNARICHIESTA,NUMEROORDINE ASC"

      ' The "?" name given to AddWithValue plays no part in the matching. ODBC binds the
      ' parameters by position, and every value is sent as a string.
      Dim DaGenerico As New Odbc.OdbcDataAdapter(QueryOrd, DBData)
      For Each ValoreParametro As String In ParametriQuery
        DaGenerico.SelectCommand.Parameters.AddWithValue("?", ValoreParametro)
      Next
      Dim DtGenerico As New DataTable
      DaGenerico.Fill(DtGenerico)

      ' An empty result adds no data rows, and the table then has only its repeating title row.
      For Each Rowmain In DtGenerico.Rows
        Dim raccorciatore As Boolean = False

        ' Loads the request links for this order row. Links with a ChiaveRichiesta of 0 or less
        ' are skipped without any lookup.
        Dim listarichieste As ArrayList = Me.FunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBData, 0, Rowmain("CHIAVE"), TelnoVan.TelnoVan.TipoOrdine.ORDINE)

        For Each rich As PWKernel.FunzioniRichieste.RichiestaRigaOrdineLegame In listarichieste
          If rich.ChiaveRichiesta > 0 Then
            Dim testata As PWKernel.FunzioniRichieste.Richiesta = Me.FunzioniRichieste.RecuperaRichiesta(DBData, rich.ChiaveRichiesta, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TESTO)
            ' A linked request whose header cannot be loaded stops the whole table at this
            ' point. The exception is logged by this method's Catch and passed on, so no report
            ' is published.
            If testata.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
            ' raccorciatore becomes True as soon as any linked request is of type RACCORCIATORE,
            ' and it is reset for each order row.
            If testata.TipoRichiesta = PWKernel.FunzioniRichieste.TipoRichiesta.RACCORCIATORE Then
              raccorciatore = True
            End If
          End If
        Next

        ' The cells below must be added in exactly the title order: Anno, S., N. Ord., Consegna,
        ' optional Commessa, Prodotto, UM plus Quantità, Residua, Lotto, Mancanti, priority.
        Dim RigaTable As Siberix.Report.Table.IRow = Table.AddRow
        Dim CellaTable As Siberix.Report.Table.ICell = RigaTable.AddCell
        CellaTable.Width = New Siberix.Report.RelativeWidth(4)
        CellaTable.Paddings.Vertical = 1
        CellaTable.Paddings.Horizontal = 1
        CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom

        CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Dim Testo As Siberix.Report.Text.IText = CellaTable.AddText
        Testo.Style = StyleTesto
        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around
        ' A DBNull ANNO prints as an empty string, because DBNull.ToString returns "". The same
        ' holds for SETTIMANA and NUMEROORDINE below.
        Testo.AddContent(Rowmain("ANNO").ToString)

        CellaTable = RigaTable.AddCell
        CellaTable.Width = New Siberix.Report.RelativeWidth(2)
        CellaTable.Paddings.Vertical = 1
        CellaTable.Paddings.Horizontal = 1
        CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
        CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Testo = CellaTable.AddText
        Testo.Style = StyleTesto
        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around
        Testo.AddContent(Rowmain("SETTIMANA").ToString)

        CellaTable = RigaTable.AddCell
        CellaTable.Width = New Siberix.Report.RelativeWidth(6)
        CellaTable.Paddings.Vertical = 1
        CellaTable.Paddings.Horizontal = 1
        CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
        CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Testo = CellaTable.AddText
        Testo.Style = StyleTesto
        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around
        Testo.AddContent(Rowmain("NUMEROORDINE").ToString)

        CellaTable = RigaTable.AddCell()
        RelWidth = 8
        If MostraCommessa Then RelWidth -= 1
        CellaTable.Width = New Siberix.Report.RelativeWidth(RelWidth)
        CellaTable.Paddings.Vertical = 1
        CellaTable.Paddings.Horizontal = 1
        CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
        CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Testo = CellaTable.AddText
        Testo.Style = StyleTesto
        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around
        ' The delivery date is parsed only when Utility.IsDate accepts it. It is then read
        ' strictly as yyyyMMdd and printed as dd/MM/yyyy, and any other value leaves the cell
        ' empty.
        If Utility.IsDate(Rowmain("DATACONSEGNARICHIESTA")) Then Testo.AddContent(Date.ParseExact(Rowmain("DATACONSEGNARICHIESTA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
        If MostraCommessa = True Then
          CellaTable = RigaTable.AddCell()
          CellaTable.Width = New Siberix.Report.RelativeWidth(8)
          CellaTable.Paddings.Vertical = 1
          CellaTable.Paddings.Horizontal = 1
          CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
          CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          Testo = CellaTable.AddText
          Testo.Style = StyleTesto
          Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around
          ' The trimmed CODICECOMMESSA is shown, and a null value gives an empty cell.
          Testo.AddContent((Rowmain("CODICECOMMESSA") & "").Trim.ToString)
        End If

        ' For DORDAVIO the Prodotto width is split into the code (8) and a description cell
        ' (RelWidth-8). Example: 23-8=15, or 18-8=10 with Commessa. The two cells together still
        ' equal the header's Prodotto width.
        CellaTable = RigaTable.AddCell()
        RelWidth = 23
        If MostraCommessa Then RelWidth -= 5
        Select Case modStampa
          Case "DORDAVIO"
            RelWidth -= 8
            CellaTable.Width = New Siberix.Report.RelativeWidth(8)
          Case Else
            CellaTable.Width = New Siberix.Report.RelativeWidth(RelWidth)
        End Select
        CellaTable.Paddings.Vertical = 1
        CellaTable.Paddings.Horizontal = 1
        CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
        CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Testo = CellaTable.AddText
        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
        ' In DORDAVIO mode only the trimmed product code is shown, in bold, and the description
        ' goes to its own cell. Otherwise code and description share one cell as "CODE - DESC".
        Select Case modStampa
          Case "DORDAVIO"
            Testo.Style = StyleTestoBold
            Testo.AddContent((Rowmain("CODICEPRODOTTO") & "").trim.ToString)
          Case Else
            Testo.Style = StyleTesto
            Testo.AddContent((Rowmain("CODICEPRODOTTO") & " - " & Rowmain("DESCPROD") & "").ToString)
        End Select
        If (modStampa & "").Trim = "DORDAVIO" Then
          CellaTable = RigaTable.AddCell()
          CellaTable.Width = New Siberix.Report.RelativeWidth(RelWidth)
          CellaTable.Paddings.Vertical = 1
          CellaTable.Paddings.Horizontal = 1
          CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
          CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
          Testo = CellaTable.AddText
          Testo.Style = StyleTesto
          Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
          Dim DescProdCell As String = (Rowmain("DESCPROD") & "").trim
          ' Long descriptions are cut to 19 characters plus "..." (22 characters) to fit the
          ' narrow DORDAVIO description cell.
          If DescProdCell.Length > 19 Then DescProdCell = DescProdCell.Substring(0, 19) & "..."
          Testo.AddContent(DescProdCell)
        End If
        ' The unit-of-measure cell (3) and the quantity cell (7) together match the 10-wide
        ' Quantità title.
        CellaTable = RigaTable.AddCell()
        CellaTable.Width = New Siberix.Report.RelativeWidth(3)
        CellaTable.Paddings.Vertical = 1
        CellaTable.Paddings.Horizontal = 1
        CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
        CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Testo = CellaTable.AddText
        Testo.Style = StyleTesto
        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around
        Testo.AddContent((Rowmain("UM") & "").ToString)

        CellaTable = RigaTable.AddCell()
        CellaTable.Width = New Siberix.Report.RelativeWidth(7)
        CellaTable.Paddings.Vertical = 1
        CellaTable.Paddings.Horizontal = 1
        CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
        CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Testo = CellaTable.AddText
        Testo.Style = StyleTesto
        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
        ' A null or non-numeric QUANTITA makes Decimal.Parse throw. The Catch of this method
        ' then logs it and passes it on, so no report is published. "N" uses the culture's default
        ' decimals, not NumeroDecimali.
        Testo.AddContent(Decimal.Parse(Rowmain("QUANTITA") & "").ToString("N"))
        ' The quantity is parsed a second time here to add it to the running total.
        QuantitaInOrdineSet += Decimal.Parse(Rowmain("QUANTITA") & "")

        CellaTable = RigaTable.AddCell()
        RelWidth = 7
        If MostraCommessa Then RelWidth -= 2
        CellaTable.Width = New Siberix.Report.RelativeWidth(RelWidth)
        CellaTable.Paddings.Vertical = 1
        CellaTable.Paddings.Horizontal = 1
        CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
        CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Testo = CellaTable.AddText
        Testo.Style = StyleTestoBold
        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
        Dim QuantitaResidua As Decimal = 0
        If (Rowmain("STATOORDINE") & "").trim <> "F" Then
          ' Residual equals QUANTITA minus QUANTITAVERSATA, computed through late binding and then
          ' parsed. For example, 100 - 40 gives 60. Rows whose STATOORDINE is "F" after trimming
          ' keep 0.
          QuantitaResidua = Decimal.Parse(Rowmain("QUANTITA") - Rowmain("QUANTITAVERSATA"))
        End If
        ' Only a positive residual is printed, so a fully or over-delivered order shows an empty
        ' cell. The residual is still added to the running total whatever its sign.
        If QuantitaResidua > 0 Then Testo.AddContent(QuantitaResidua.ToString("N" & NumeroDecimali))
        QuantitaResiduaSet += QuantitaResidua


        CellaTable = RigaTable.AddCell()
        CellaTable.Width = New Siberix.Report.RelativeWidth(7)
        CellaTable.Paddings.Vertical = 1
        CellaTable.Paddings.Horizontal = 1
        CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
        CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Testo = CellaTable.AddText
        Testo.Style = StyleTesto
        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around
        ' The lots are looked up by origin type RIGA_ORDINE_PRODUZIONE with the order row key as a
        ' trimmed string.
        Dim ListinoLotto As ArrayList = Me.FunzioniControlloQualita.RecuperaTestateLottiDaOrigine(DBData, PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.RIGA_ORDINE_PRODUZIONE, 0, (Rowmain("CHIAVE") & "").trim)
        Dim NumeroInternolotto As String = ""
        Dim Lotto As PWKernel.FunzioniControlloQualita.TestataLotto
        ' A Nothing or empty lot list leaves the Lotto cell empty.
        If Not ListinoLotto Is Nothing AndAlso ListinoLotto.Count > 0 Then
          For Each Lotto In ListinoLotto
            ' The internal lot numbers are joined with line breaks, so lots A1 and A2 print as two
            ' lines. No separator is added while the text built so far is blank.
            If (NumeroInternolotto & "").Trim <> "" Then
              NumeroInternolotto &= Environment.NewLine
            End If
            NumeroInternolotto &= Lotto.LottoInterno
          Next
        End If
        Testo.AddContent(NumeroInternolotto)

        CellaTable = RigaTable.AddCell()
        CellaTable.Width = New Siberix.Report.RelativeWidth(31)
        CellaTable.Paddings.Vertical = 1
        CellaTable.Paddings.Horizontal = 1
        CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
        CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        CellaTable.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Testo = CellaTable.AddText
        Testo.Style = StyleTesto
        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
        ' Missing components are fetched by the order row key converted with CInt.
        Dim ListaMancanti As List(Of PWKernel.FunzioniLogistica.Mancante) = Me.FunzioniLogistica.RecuperaListaMancantiOrdine(DBData, TelnoVan.TelnoVan.TipoOrdine.ORDINE, 0, CInt(Rowmain("CHIAVE")))
        Dim ContenutoMancanti As String = ""
        For Each mancante As PWKernel.FunzioniLogistica.Mancante In ListaMancanti
          Dim stringa As String = ""
          stringa = mancante.CodiceProdotto & " - " & mancante.DescrizioneProdotto
          ' Each entry is "code - description", trimmed and cut to 45 characters plus "..." (48 in
          ' all) when longer. The entries are stacked one per line.
          If (stringa & "").Trim.Length > 45 Then stringa = (stringa & "").Trim.Substring(0, 45) & "..."
          If (ContenutoMancanti & "").Trim <> "" Then ContenutoMancanti &= Environment.NewLine
          ContenutoMancanti &= stringa
        Next
        Testo.AddContent(ContenutoMancanti)

        CellaTable = RigaTable.AddCell()
        CellaTable.Width = New Siberix.Report.RelativeWidth(2)
        CellaTable.Paddings.Vertical = 1
        CellaTable.Paddings.Horizontal = 1
        CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
        Testo = CellaTable.AddText
        Testo.Style = StyleTestoBold
        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around
        ' Priority 1 prints "!" and 2 prints "!!!". Priorities -1 and 0, and any other value,
        ' leave the cell blank.
        Select Case Rowmain("PRIORITA")
          Case -1
          Case 0
          Case 1
            Testo.AddContent("!")
          Case 2
            Testo.AddContent("!!!")
        End Select


        ' After the loop this holds the SETTIMANA of the last row processed, and it stays empty
        ' when no rows were found.
        SettimanaAppoggio = Rowmain("SETTIMANA")

      Next
      If (SettimanaAppoggio & "").Trim <> "" Then
      End If


    Catch ex As Exception
      Me.Utility.LogRecord(ex, "PWNET")
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Builds a single totals row with the label "Totale settimana" plus the given week, the quantity
  ''' total and the residual total. Its only other content is empty or bordered cells that line up
  ''' under the data columns.
  ''' </summary>
  Private Sub PDF_Body_Dati_TotSettimana(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, Settimana As String, QuantitaInOrdineSet As Decimal, QuantitaResiduaSet As Decimal)
    Try

      Dim StyleTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
      Dim StyleTestoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

      ' The row is appended to the table passed in, after any rows already added to it.
      Dim RigaTable As Siberix.Report.Table.IRow = Table.AddRow
      Dim CellaTable As Siberix.Report.Table.ICell

      CellaTable = RigaTable.AddCell
      CellaTable.Width = New Siberix.Report.RelativeWidth(4)
      CellaTable.Paddings.Vertical = 1
      CellaTable.Paddings.Horizontal = 1
      CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Dim Testo As Siberix.Report.Text.IText = CellaTable.AddText
      Testo.Style = StyleTesto
      Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around
      ' The leading cells hold no text and only show a top border, so the totals row reads as one
      ' band under the order rows.
      Testo.AddContent("")

      CellaTable = RigaTable.AddCell
      CellaTable.Width = New Siberix.Report.RelativeWidth(4)
      CellaTable.Paddings.Vertical = 1
      CellaTable.Paddings.Horizontal = 1
      CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Testo = CellaTable.AddText
      Testo.Style = StyleTesto
      Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Testo.AddContent("")

      CellaTable = RigaTable.AddCell
      CellaTable.Width = New Siberix.Report.RelativeWidth(6)
      CellaTable.Paddings.Vertical = 1
      CellaTable.Paddings.Horizontal = 1
      CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Testo = CellaTable.AddText
      Testo.Style = StyleTesto
      Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around
      Testo.AddContent("")

      CellaTable = RigaTable.AddCell
      CellaTable.Width = New Siberix.Report.RelativeWidth(8)
      CellaTable.Paddings.Vertical = 1
      CellaTable.Paddings.Horizontal = 1
      CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Testo = CellaTable.AddText
      Testo.Style = StyleTesto
      Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around

      CellaTable = RigaTable.AddCell()
      CellaTable.Width = New Siberix.Report.RelativeWidth(23)
      CellaTable.Paddings.Vertical = 1
      CellaTable.Paddings.Horizontal = 1
      CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Testo = CellaTable.AddText
      Testo.Style = StyleTestoBold
      Testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
      ' The label sits under the product column, in bold.
      Testo.AddContent("Totale settimana " & Settimana)

      CellaTable = RigaTable.AddCell()
      CellaTable.Width = New Siberix.Report.RelativeWidth(3)
      CellaTable.Paddings.Vertical = 1
      CellaTable.Paddings.Horizontal = 1
      CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Testo = CellaTable.AddText
      Testo.Style = StyleTesto
      Testo.Alignment.Horizontal = Siberix.Report.Alignment.Around

      CellaTable = RigaTable.AddCell()
      CellaTable.Width = New Siberix.Report.RelativeWidth(7)
      CellaTable.Paddings.Vertical = 1
      CellaTable.Paddings.Horizontal = 1
      CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Testo = CellaTable.AddText
      Testo.Style = StyleTestoBold
      Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
      ' The quantity total uses plain "N", so the current culture's default decimals apply rather
      ' than NumeroDecimali, just as in the per-row quantity cell.
      Testo.AddContent(QuantitaInOrdineSet.ToString("N"))

      CellaTable = RigaTable.AddCell()
      CellaTable.Width = New Siberix.Report.RelativeWidth(7)
      CellaTable.Paddings.Vertical = 1
      CellaTable.Paddings.Horizontal = 1
      CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Testo = CellaTable.AddText
      Testo.Style = StyleTestoBold
      Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
      ' The residual total is printed with NumeroDecimali decimals and only when it is above zero,
      ' matching the per-row residual rule.
      If QuantitaResiduaSet > 0 Then Testo.AddContent(QuantitaResiduaSet.ToString("N" & NumeroDecimali))

      CellaTable = RigaTable.AddCell()
      CellaTable.Width = New Siberix.Report.RelativeWidth(7)
      CellaTable.Paddings.Vertical = 1
      CellaTable.Paddings.Horizontal = 1
      CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Testo = CellaTable.AddText
      Testo.Style = StyleTesto
      Testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
      CellaTable = RigaTable.AddCell()
      CellaTable.Width = New Siberix.Report.RelativeWidth(31)
      CellaTable.Paddings.Vertical = 1
      CellaTable.Paddings.Horizontal = 1
      CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom
      CellaTable.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellaTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      CellaTable.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

      ' The last narrow cell lines up with the priority column and, as in the data rows, has no
      ' border.
      CellaTable = RigaTable.AddCell()
      CellaTable.Width = New Siberix.Report.RelativeWidth(2)
      CellaTable.Paddings.Vertical = 1
      CellaTable.Paddings.Horizontal = 1
      CellaTable.Alignment.Vertical = Siberix.Report.Alignment.Bottom


    Catch ex As Exception
      ' Failures are logged but not rethrown, so the caller goes on without the totals row.
      Me.Utility.LogRecord(ex, "PWNET")
    End Try
  End Sub

End Class
