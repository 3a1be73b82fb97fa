' Builds a PDF for one sales invoice and returns the published file path passed through
' Utility.CryptData, or an empty string on failure. GeneraStampa opens the company and system
' connections, loads the invoice header and holder, and fills the shared Language dictionary. It
' then calls PDF for the page heading, the repeating page footer and the body. The body adds a
' repeating header block, the line rows with notes, references and advances, and a totals box that
' prints the net-goods sum gathered by the line pass. Each private step logs its own exceptions,
' so a failing part leaves its section incomplete while the file is still published.
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports Siberix.Graphics
Imports Siberix.Report
Imports System.Data.Odbc
Imports System.Globalization
Imports Siberix.Report.Section

Public Class Dordavio_FatturaVendita

  ''' <summary>
  ''' Session data given to the constructor. It supplies both connection strings and the user name
  ''' written with every logged exception, and it is handed to each kernel helper this class
  ''' creates.
  ''' </summary>
  Dim Login As StrutturaLogin
  ''' <summary>
  ''' Helper built from Login. It serves label dictionaries, lookups by code through GetCodeValue,
  ''' date checks, the output path, CryptData and exception logging.
  ''' </summary>
  Dim Utility As TelnoVan.TelnoVan
  ''' <summary>
  ''' Label dictionary shared by all rendering methods. It is assigned only in GeneraStampa, so
  ''' every other method depends on GeneraStampa having run first. Each label uses the translated
  ''' text when the key exists and otherwise prints the key itself, so a missing translation shows
  ''' up on the printout as the raw key.
  ''' </summary>
  Dim Language As Dictionary(Of String, String)
  ''' <summary>
  ''' Location passed to Utility.GetDictionary each time a label dictionary is loaded.
  ''' </summary>
  Dim IndirizzoDictionary As String
  Dim FunzioniFattureVendita As FunzioniFattureVendita
  Dim FunzioniElementi As FunzioniElementi
  Dim FunzioniAnagrafiche As FunzioniAnagrafiche
  ''' <summary>
  ''' Decimal places for quantities, prices and discount percentages. Each defaults to 2 and is used
  ''' to build the N format string; for example 3 gives "N3", so a quantity of 1234.5 prints with
  ''' three decimals and group separators in the current culture.
  ''' </summary>
  Dim NumeroDecimaliQta As Integer
  Dim NumeroDecimaliValori As Integer
  Dim NumeroDecimaliSconti As Integer
  ''' <summary>
  ''' Named parameters supplied by the caller. Only the three NUMERODECIMALI keys are read in this
  ''' class.
  ''' </summary>
  Dim ListaParametri As Dictionary(Of String, String)

#Region "Funzioni Pubbliche"

  ''' <summary>
  ''' Creates the kernel helpers with the same Login and reads the optional decimal settings. A
  ''' missing key, or a blank or Nothing value, keeps the default of 2, because the &amp; "" turns
  ''' Nothing into an empty string before Trim. A non-numeric value makes Integer.Parse throw, so
  ''' the object is not created.
  ''' </summary>
  Public Sub New(ByVal LoginValue As StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal ListaParametriValue As Dictionary(Of String, String))
    Login = LoginValue
    ' All helpers receive the same Login, so every lookup runs in the same session context.
    Utility = New TelnoVan.TelnoVan(Login)
    IndirizzoDictionary = IndirizzoDictionaryValue
    FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
    FunzioniElementi = New PWKernel.FunzioniElementi(Login)
    FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
    ListaParametri = ListaParametriValue
    NumeroDecimaliValori = 2
    If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then
      NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
    End If
    NumeroDecimaliQta = 2
    If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
      NumeroDecimaliQta = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
    End If
    NumeroDecimaliSconti = 2
    If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then
      NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
    End If
  End Sub

#Region "Stampa Fattura Vendita"
  ''' <summary>
  ''' Renders the invoice identified by ChiaveFattura and returns Utility.CryptData applied to the
  ''' published path. Any exception that reaches this method is logged and turns into an empty
  ''' return value, which is the only failure signal the caller gets. The Finally block closes
  ''' whichever connection is still open on both paths.
  ''' </summary>
  Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
    Dim DBData As New OdbcConnection
    Dim DBOrig As New OdbcConnection
    Try
      ' DBData uses the company database string and serves every invoice, customer and code
      ' lookup. DBOrig uses the system database string and is passed on only for the page heading.
      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      DBOrig.ConnectionString = Login.DBString
      DBOrig.Open()

      Dim StampaImballi As Boolean = False
      ' The header is read through the company connection. Its number and date feed the file name,
      ' the title grid, the totals box and the due dates.
      Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
      ' A key of zero or less means no header was found. Throwing here skips all rendering and
      ' makes the method return an empty string.
      If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

      ' The invoice holder drives the label language, the nation checks in the page footer and
      ' product descriptions, and the holder block of the header.
      Dim Intestatario As FunzioniElementi.AnagraficaElementi =
        FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale,
                                                   FunzioniElementi.ModalitaRecuperoindirizzi.LeggiSenzaIndirizzi)

      'DATI PER STAMPA
      If Intestatario.Lingua <> "" Then
        ' Language choice: a holder with a language code loads the lomb_report dictionary for that
        ' code in lower case. If that returns Nothing, nation codes other than 0 and 82 fall back
        ' to the "en" dictionary and the rest to "it". A holder with no language code loads the
        ' "it" dictionary from "application" instead.
        Language = Utility.GetDictionary(Intestatario.Lingua.ToLower, IndirizzoDictionary, "lomb_report")
        If Language Is Nothing Then
          If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
            Language = Utility.GetDictionary("en", IndirizzoDictionary, "lomb_report")
          Else
            Language = Utility.GetDictionary("it", IndirizzoDictionary, "lomb_report")
          End If
        End If
      Else
        Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
      End If

      Dim nazForPrint As Integer = 0
      If Not Int32.TryParse(Login.NazioneAzienda, nazForPrint) Then nazForPrint = 82

      Dim Path As String = ""

      ' The file name joins the invoice number and the raw integer invoice date. For example,
      ' number 123 gives FTV_123_ followed by the date digits and .pdf. ValidateString filters the
      ' name for use as a file before it is appended to the generic folder.
      Dim NomeFile As String = "FTV_" & CType(TestataFattura.NumeroFattura, String) & "_" & CType(TestataFattura.DataFattura, String) & ".pdf"
      ' Path starts empty, so the result is the generic folder from CreatePath followed by the
      ' validated file name.
      Path &= Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC)
      Path &= Utility.ValidateString(NomeFile, TelnoVan.TelnoVan.MatchType.File)

      ' The report object is created here, filled by PDF through the reference parameter, and
      ' published afterwards.
      Dim Report As New Siberix.Report.Report

      'CREA DOCUMENTO
      PDF(DBData, DBOrig, Report, TestataFattura, StampaImballi, Intestatario)

      ' Publishing writes the file even when parts of the body failed, because PDF and its helpers
      ' catch and log their own exceptions instead of passing them up.
      Report.Publish(Path, Siberix.Report.FileFormat.PDF)

      ' Both connections are closed before the path is returned. The Finally block then finds them
      ' closed and does nothing more.
      DBData.Close()
      DBOrig.Close()

      Return Utility.CryptData(Path)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return ""
    Finally
      ' Runs after both the success and the failure path. A connection that never opened is still
      ' Closed, so only an open one is closed here.
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
      If DBOrig.State <> ConnectionState.Closed Then DBOrig.Close()
    End Try
  End Function

#End Region

#End Region

#Region "Funzioni private legate al report"


#Region "Report"

  ''' <summary>
  ''' Builds the single A4 portrait section. The heading comes from the kernel report using the
  ''' system connection, then the repeating page footer is added, then the named data container
  ''' receives the body. Any exception is logged and leaves the report with whatever was added up to
  ''' that point.
  ''' </summary>
  Private Sub PDF(ByRef DBData As OdbcConnection, ByRef DBsys As OdbcConnection, ByRef Report As Siberix.Report.Report,
                  ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita,
                  ByVal StampaImballi As Boolean,
                  ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
    Try
      ' The whole invoice is one section, so the page numbering set in the footer counts across
      ' all its pages.
      Dim Section As Section.ISection = Report.AddSection
      Section.PageSize = PageSizes.A4
      Section.PageOrientation = PageOrientation.Portrait

      'INTESTAZIONE ********************************************************************************************************
      Dim PDFIntestazione As New PWKernel.Report(Login)
      ' The heading reads from DBsys, the system connection, not the company one. The True
      ' argument is passed as is.
      PDFIntestazione.Dordavio_Header_V(Section, DBsys, True)

      'FOOTER ************************************************************************************************************
      PDF_Footer(Section, TestataFattura, Intestatario)

      ' All body content goes into this named container, separate from the heading and the page
      ' footer.
      Dim ContainerPrincipale As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")

      PDF_Body(DBData, ContainerPrincipale, TestataFattura, StampaImballi, Intestatario, Section)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#Region "Footer"

  ''' <summary>
  ''' Adds a page footer 70 high that repeats on every page. It holds the sales-conditions text in a
  ''' 575-wide table under a light-gray top rule, an optional COPIA CONFORME line, and the
  ''' page-numbering template. Errors are logged and the footer stays as far as it was built.
  ''' </summary>
  Private Sub PDF_Footer(ByRef Section As Section.ISection,
                         ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita,
                         ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
    Try
      ' The 8-point style serves the COPIA CONFORME line and the page numbers; the 5-point style
      ' serves the long conditions text.
      Dim StyleTextMedium As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
      Dim StyleText As New Siberix.Report.Text.Style(New Font("Arial", 5), Brushes.Black)

      'SPAZIO TABELLARE NEL BODY DEL REPORT PER BARRARE LA FOOTER
      Dim TableFooter As Siberix.Report.Table.ITable
      Dim RowFooter As Table.IRow
      Dim CellFooter As Table.ICell
      Dim Text As Siberix.Report.Text.IText

      'FOOTER
      Dim FooterF As Section.IFooter = Section.AddFooter
      FooterF.Repeat = True
      FooterF.Height = 70

      ' The fixed width of 575 sizes the footer table independently of the relative widths used in
      ' the body.
      TableFooter = FooterF.AddTable(10, 0)
      TableFooter.Width = New FixedWidth(575)
      TableFooter.Borders.Top = New Siberix.Report.Border(Pens.LightGray)

      'Rigo footer (condizioni di vendita)
      RowFooter = TableFooter.AddRow
      CellFooter = RowFooter.AddCell
      CellFooter.Width = New RelativeWidth(85)
      CellFooter.Paddings.Top = 3
      CellFooter.Alignment.Vertical = Alignment.Middle

      Text = CellFooter.AddText
      Text = CellFooter.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleText

      CellFooter.Paddings.Left = 3
      Text.AddContent("CONDIZIONI DI VENDITA : La merce viaggia a rischio e pericolo del Committente anche se venduta franco destini. " & Environment.NewLine &
                       "Eventuali reclami devono essere fatti entro 8 giorni dal ricevimento della merce. Per tutti gli effetti legali si intende eletto il domicilio di Bergamo.")

      ' The extra line appears only when the holder's nation code is 82 and the invoice date is at
      ' or after the fixed threshold. The invoice date is an integer in yyyyMMdd form, so
      ' comparing it as an integer orders it the same way as the dates.
      If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
        RowFooter = TableFooter.AddRow
        CellFooter = RowFooter.AddCell
        CellFooter.Width = New RelativeWidth(80)
        Text = CellFooter.AddText
        Text.Alignment.Horizontal = Alignment.Near
        Text.Alignment.Vertical = Alignment.Bottom
        Text.Style = StyleTextMedium
        Text.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
      End If

      'Numerazione Pagine
      Dim pnp As New Siberix.Report.Section.PageNumbering()
      ' Page numbers render as "Pagina x di y" in the 8-point style, 9 points down. Continue False
      ' and SkipFirst False mean numbering does not carry on from an earlier section and the first
      ' page is numbered too.
      pnp.Template = "Pagina {0} di {1}"
      pnp.Style = StyleTextMedium
      pnp.OffsetY = 9
      pnp.Continue = False
      pnp.SkipFirst = False
      Section.PageNumbering = pnp
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

#Region "Corpo"

  ''' <summary>
  ''' Lays out the body as a full-width outer table with spacing 20 on top, right and left and 5 at
  ''' the bottom. Its single cell holds TableSec, which the three steps fill in a fixed order. The
  ''' rows pass accumulates TotaleOmaggi and TotaleValMerce by reference, and the totals step reads
  ''' them, so the rows must be rendered before the totals.
  ''' </summary>
  Private Sub PDF_Body(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer,
                       ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita,
                       ByVal StampaImballi As Boolean, ByVal Intestatario As FunzioniElementi.AnagraficaElementi,
                       ByRef Section As Siberix.Report.Section.ISection)
    Try
      'Lista imponibili
      Dim ListaImponibili As New Hashtable

      'Totale omaggi
      Dim TotaleOmaggi As Decimal = 0

      Dim TotaleValMerce As Decimal = 0

      'Corpo del documento (tabella principale)
      Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable()
      TablePrincipale.Width = New RelativeWidth(100)
      TablePrincipale.Spacings.Top = 20
      TablePrincipale.Spacings.Right = 20
      TablePrincipale.Spacings.Left = 20
      TablePrincipale.Spacings.Bottom = 5

      ' One row and one cell: TableSec inside them is the table that receives the header block,
      ' the lines table and the totals box.
      Dim RowPrincipale As Table.IRow = TablePrincipale.AddRow
      Dim CellPrincipale As Table.ICell = RowPrincipale.AddCell
      Dim TableSec As Table.ITable = CellPrincipale.AddTable
      TableSec.Spacings.All = 0

      ' The sales causale is needed by both the header title and the line amounts. When its code
      ' comes back blank, the throw is caught and logged below, and the whole body is skipped,
      ' leaving only the page heading and footer.
      Dim ObjCausale As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)
      If (ObjCausale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)

      '***********************************************************************************************************************************
      'Intestazioni Colonne
      '**********************************************************************************************************************************
      PDF_Body_Intestazione(DBData, TableSec, TestataFattura, Intestatario, Section, ObjCausale)

      '***********************************************************************************************************************************
      'Righe Documento
      PDF_Body_RigheDoc(DBData, TableSec, TestataFattura, ListaImponibili, Intestatario, StampaImballi, TotaleOmaggi, TotaleValMerce, ObjCausale)

      '***********************************************************************************************************************************
      'Footer
      PDF_Body_Footer(DBData, TableSec, TestataFattura, ListaImponibili, Intestatario, TotaleOmaggi, TotaleValMerce)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#Region "Intestazioni"

  ''' <summary>
  ''' Fills the repeating header of TableSec with the holder block and a grid of document data:
  ''' title, holder code, date, number, payment terms, VAT number, tax code, currency, customer
  ''' bank, delivery and shipping terms, carrier, goods appearance, parcels and pallets. Because it
  ''' sits in the table header, it is drawn again on every page the rows reach. A failed lookup
  ''' throws, is logged, and leaves every later cell out.
  ''' </summary>
  Private Sub PDF_Body_Intestazione(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable,
                                    ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita,
                                    ByVal Intestatario As FunzioniElementi.AnagraficaElementi,
                                    ByRef Section As Siberix.Report.Section.ISection,
                                    ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita)
    Try
      ' Local helpers for language descriptions and master data. Inside this method the local
      ' FunzioniAnagrafiche shadows the class field of the same name.
      Dim FunzioniLingue As New PWKernel.FunzioniLingue(Login)
      Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)

      'Stili
      Dim StyleCommonBold As New Siberix.Report.Text.Style(New Font("Arial", 11, FontStyle.Bold), Brushes.Black)
      Dim StyleTextBold As New Siberix.Report.Text.Style(New Font("Arial", 9, FontStyle.Bold), Brushes.Black)
      Dim StyleTextBoldSmall As New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
      Dim StyleTextSmall As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
      Dim StyleTextSmallS As New Siberix.Report.Text.Style(New Font("Arial", 5), Brushes.Black)

      'Intestazioni
      Dim TableHeader As Siberix.Report.Table.ITable
      Dim HeaderF As Siberix.Report.Table.IHeader
      Dim Row As Siberix.Report.Table.IRow
      Dim Cell As Table.ICell
      Dim Text As Siberix.Report.Text.IText

      ' Repeat makes the whole block reappear at the top of each page the table continues onto.
      HeaderF = TablePrincipale.Header
      HeaderF.Repeat = True

      Cell = HeaderF.AddCell
      ' The nested table adds 10 points of spacing above the holder block; its single row is split
      ' into the left and right halves.
      TableHeader = Cell.AddTable
      TableHeader.Spacings.Top = 10
      Row = TableHeader.AddRow
      Cell = Row.AddCell
      Cell.Width = New RelativeWidth(50)

      '***********************************************************************************************************************************
      'Cliente intestatario
      Dim TableCliente As Siberix.Report.Table.ITable = Cell.AddTable
      Row = TableCliente.AddRow
      Cell = Row.AddCell
      Cell.Width = New RelativeWidth(100)
      ' This first cell holds only a blank bold text with padding above and below, which reserves
      ' vertical room in the block.
      Cell.Paddings.Top = 25
      Cell.Paddings.Bottom = 10
      Cell.Paddings.Left = 3
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Alignment.Vertical = Alignment.Bottom
      Text.Style = StyleCommonBold
      Text.AddContent(" ")

      ' The billing customer is loaded with all its addresses. A blank code throws before any
      ' holder text is written, so the header then contains only the blank cell above.
      Dim Cliente As FunzioniElementi.AnagraficaElementi =
        FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione,
                                                   FunzioniElementi.ModalitaRecuperoindirizzi.LeggiTuttiIndirizzi)
      If (Cliente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

      Dim Destinatario As New FunzioniElementi.AnagraficaElementi
      ' A shipping reference without commas is treated as a single code and loaded. When the code
      ' does not resolve, it falls back to the billing customer. With several comma-separated
      ' codes, Destinatario stays a new empty object.
      If TestataFattura.RifClieSped.Split(",").Count = 1 Then
        Destinatario = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped,
                                                                  FunzioniElementi.ModalitaRecuperoindirizzi.LeggiTuttiIndirizzi)
        If (Destinatario.Codice & "").Trim = "" Then Destinatario = Cliente
      End If

      'Cliente fatturazione
      Cell = Row.AddCell
      Cell.Width = New RelativeWidth(50)
      Cell.Paddings.Bottom = 10
      TableCliente = Cell.AddTable
      Row = TableCliente.AddRow

      '" Intestatario
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(100)

      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmallS
      ' Label pattern repeated throughout: the uppercase translation when the key is in Language,
      ' otherwise the lowercase key itself.
      If Language.ContainsKey("intestatario") Then
        Text.AddContent(Language.Item("intestatario").ToUpper)
      Else
        Text.AddContent("intestatario")
      End If

      ' The second row of the right block holds the holder text; the document grid is nested
      ' inside this same cell, below the text.
      Row = TableCliente.AddRow
      Cell = Row.AddCell()
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Paddings.Bottom = 10
      Cell.Width = New RelativeWidth(100)

      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall

      ' With an original holder code, the block shows the code, the name, street and number,
      ' postcode with locality and province, and the nation description from an_nazioni, always
      ' taken from the first address in the list. Without addresses it prints three empty lines in
      ' its place. Without an original holder code, only the company name is shown.
      If TestataFattura.IntestatarioOriginale <> "" Then
        Dim IntestaContent As String = ""

        Dim indirizzoPrinc As New FunzioniElementi.AnagraficaIndirizzo
        ' Guards against both Nothing and DBNull before reading Count and casting the first
        ' element to an address.
        If Not Intestatario.Indirizzi Is Nothing AndAlso Not Intestatario.Indirizzi Is DBNull.Value AndAlso
         Intestatario.Indirizzi.Count > 0 Then
          indirizzoPrinc = CType(Intestatario.Indirizzi(0), FunzioniElementi.AnagraficaIndirizzo)
          IntestaContent = Intestatario.Codice & Environment.NewLine & Intestatario.RagioneSociale & Environment.NewLine & indirizzoPrinc.Via & ", " & indirizzoPrinc.Civico
          IntestaContent &= Environment.NewLine & indirizzoPrinc.CAP & " " & indirizzoPrinc.Localita & " " & indirizzoPrinc.Provincia
          IntestaContent &= Environment.NewLine & CType(Utility.GetCodeValue(DBData,
                                                 "an_nazioni", indirizzoPrinc.Nazione, "CODICE", "DESCRIZIONE",
                                                 False), String) & ""
          IntestaContent &= Environment.NewLine
        Else
          IntestaContent = ""
          IntestaContent &= Environment.NewLine
          IntestaContent &= Environment.NewLine
          IntestaContent &= Environment.NewLine
        End If

        Text.AddContent(IntestaContent)
      Else
        Dim TitoloIntestatario = Intestatario.RagioneSociale
        Text.AddContent(TitoloIntestatario)
      End If

      'Tabella interna ai box cliente intestatario e fatturazione
      TableCliente = Cell.AddTable
      Row = TableCliente.AddRow

      'codcli
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(16)
      Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Alignment.Vertical = Alignment.Bottom
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("codcli") Then
        Text.AddContent(Language.Item("codcli").ToUpper)
      Else
        Text.AddContent("codcli")
      End If

      '"datafattura"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Alignment.Vertical = Alignment.Bottom
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("datafattura") Then
        Text.AddContent(Language.Item("datafattura").ToUpper)
      Else
        Text.AddContent("datafattura")
      End If

      '"numerofattura"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Alignment.Vertical = Alignment.Bottom
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("numerofattura") Then
        Text.AddContent(Language.Item("numerofattura").ToUpper)
      Else
        Text.AddContent("numerofattura")
      End If

      'Secondo rigo contenuto nelle intestazioni (CODICE CLIENTE E RAGIONE SOCIALE)
      Row = TableCliente.AddRow
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(50)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Alignment.Vertical = Alignment.Bottom
      Text.Style = StyleCommonBold
      Dim tipoFattura As String = ""
      ' Title choice, first match wins: causale code D01, then a causale of credit-note type, then
      ' the pre-invoice flag, otherwise a normal invoice. With no translations loaded the last
      ' case would read "fattura vendita".
      If TestataFattura.Causale = "D01" Then
        If Language.ContainsKey("lomb_notadebito") Then
          tipoFattura = Language.Item("lomb_notadebito").ToUpper
        Else
          tipoFattura = "nota debito"
        End If
      ElseIf ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Note_Credito Then
        If Language.ContainsKey("lomb_notaaccredito") Then
          tipoFattura = Language.Item("lomb_notaaccredito").ToUpper
        Else
          tipoFattura = "nota accredito"
        End If
      Else
        If TestataFattura.PreFattura Then
          If Language.ContainsKey("lomb_prefatturavendita") Then
            tipoFattura = Language.Item("lomb_prefatturavendita").ToUpper
          Else
            tipoFattura = "prefattura vendita"
          End If
        Else
          If Language.ContainsKey("lomb_fatturavendita") Then
            tipoFattura = Language.Item("lomb_fatturavendita").ToUpper
          Else
            tipoFattura = "fattura vendita"
          End If
        End If
      End If
      ' FITTIZIA is appended after a space in three cases: the causale has no fiscal causale, the
      ' linked accounting causale has no VAT register, or that register is not flagged as sent to
      ' accounting. A flagged register adds nothing. An unknown accounting causale or register
      ' throws and stops the header. Example with no translations: a pre-invoice whose causale has
      ' no fiscal causale reads "prefattura vendita FITTIZIA".
      If (ObjCausale.CausaleFiscale & "").Trim <> "" Then
        Dim ObjCausaleContabile As PWKernel.FunzioniAnagrafiche.CausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(DBData, (ObjCausale.CausaleFiscale & "").Trim)
        If (ObjCausaleContabile.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & (ObjCausale.CausaleFiscale & "").Trim)

        If (ObjCausaleContabile.CodRegIva & "").Trim = "" Then
          tipoFattura &= " "
          If Language.ContainsKey("fittizia") Then
            tipoFattura &= (Language.Item("fittizia") & "").ToUpper
          Else
            tipoFattura &= "FITTIZIA"
          End If
        Else
          Dim RegistroIva As PWKernel.FunzioniAnagrafiche.RegistroIVA = FunzioniAnagrafiche.RecuperaRegistroIVA(DBData, (ObjCausaleContabile.CodRegIva & "").Trim)
          If (RegistroIva.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaRegistroIVA_" & (ObjCausaleContabile.CodRegIva & "").Trim)

          If Not RegistroIva.SentContabilita Then
            tipoFattura &= " "
            If Language.ContainsKey("fittizia") Then
              tipoFattura &= (Language.Item("fittizia") & "").ToUpper
            Else
              tipoFattura &= "FITTIZIA"
            End If
          End If
        End If
      Else
        tipoFattura &= " "
        If Language.ContainsKey("fittizia") Then
          tipoFattura &= (Language.Item("fittizia") & "").ToUpper
        Else
          tipoFattura &= "FITTIZIA"
        End If
      End If
      Text.AddContent(tipoFattura)

      '"codcli"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(16)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall
      ' The code printed is the invoice holder's, not the billing customer's loaded above.
      Text.AddContent(Intestatario.Codice)

      '"datafattura"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall
      ' The invoice date is an integer in yyyyMMdd form. It is parsed and shown as dd/MM/yyyy only
      ' when Utility.IsDate accepts it; otherwise a single space is printed.
      If Utility.IsDate(TestataFattura.DataFattura) Then
        Text.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
      Else
        Text.AddContent(" ")
      End If

      '"numerofattura"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall
      ' A single space is written when a value is missing, the same convention the other value
      ' cells follow.
      If TestataFattura.NumeroFattura <> "" Then
        Text.AddContent(TestataFattura.NumeroFattura)
      Else
        Text.AddContent(" ")
      End If

      'Terzo rigo contenuto nelle intestazioni (MODALITA DI PAGAMENTO E PARTITA IVA)
      Row = TableCliente.AddRow
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(50)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Alignment.Vertical = Alignment.Bottom
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("modalitapagamento") Then
        Text.AddContent(Language.Item("modalitapagamento").ToUpper)
      Else
        Text.AddContent("modalitapagamento")
      End If

      '"partitaiva"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(16)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Alignment.Vertical = Alignment.Bottom
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("partitaiva") Then
        Text.AddContent(Language.Item("partitaiva").ToUpper)
      Else
        Text.AddContent("partitaiva")
      End If

      '"codicefiscale"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Alignment.Vertical = Alignment.Bottom
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("codicefiscale") Then
        Text.AddContent(Language.Item("codicefiscale").ToUpper)
      Else
        Text.AddContent("codicefiscale")
      End If

      '"valuta"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Alignment.Vertical = Alignment.Bottom
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("valuta") Then
        Text.AddContent(Language.Item("valuta").ToUpper)
      Else
        Text.AddContent("valuta")
      End If

      'Quinto rigo (MODALITA DI PAGAMENTO E PARTITA IVA)
      Row = TableCliente.AddRow
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(50)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Alignment.Vertical = Alignment.Bottom
      Text.Style = StyleTextSmall
      ' Payment terms: the description in the holder's language is preferred. When that comes back
      ' blank, the plain DESCRIZIONE from an_modpag is used. A blank code prints a space. The same
      ' two-step lookup repeats for delivery terms in an_modcons and shipping terms in an_modsped.
      If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
        Dim DescrizioneInLingua As String = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modpag", TestataFattura.ModalitaPagamento, Intestatario.Lingua, True) & "").Trim

        If DescrizioneInLingua <> "" Then
          Text.AddContent(DescrizioneInLingua)
        Else
          Text.AddContent(CType(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True), String) & "")
        End If
      Else
        Text.AddContent(" ")
      End If

      '"partitaiva"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(16)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall
      ' esecontr becomes True when the UE field of the holder's nation in an_nazioni converts to
      ' False. The VAT number is then hidden, just as it is when empty or "0". Example: a holder
      ' whose nation has UE false gets a blank VAT cell even with a VAT number on file.
      Dim esecontr = False
      If CType(Utility.GetCodeValue(DBData, "an_nazioni", Intestatario.Nazione, "CODICE", "UE", False), Boolean) = False Then
        esecontr = True
      End If
      If Intestatario.PartitaIVA.ToString() <> "" AndAlso Intestatario.PartitaIVA.ToString() <> "0" AndAlso esecontr = False Then
        Text.AddContent(Intestatario.PartitaIVA)
      Else
        Text.AddContent(" ")
      End If

      '"codicefiscale"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall
      ' Appending a space before Trim makes a Nothing tax code compare as empty, so the cell gets
      ' a single space.
      If (Intestatario.CodiceFiscale & " ").Trim <> "" Then
        Text.AddContent(Intestatario.CodiceFiscale)
      Else
        Text.AddContent(" ")
      End If

      '"valuta"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Alignment.Vertical = Alignment.Bottom
      Text.Style = StyleTextSmall
      Text.AddContent(TestataFattura.Valuta)

      'Sesto rigo del box cliente
      Row = TableCliente.AddRow
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(50)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("bancacliente") Then
        Text.AddContent(Language.Item("bancacliente").ToUpper)
      Else
        Text.AddContent("bancacliente")
      End If

      '"modalitaconsegna"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(25)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("modalitaconsegna") Then
        Text.AddContent(Language.Item("modalitaconsegna").ToUpper)
      Else
        Text.AddContent("modalitaconsegna")
      End If

      '"modalitaspedizione"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(25)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("modalitaspedizione") Then
        Text.AddContent(Language.Item("modalitaspedizione").ToUpper)
      Else
        Text.AddContent("modalitaspedizione")
      End If

      'Settimo rigo (VALORI DI RITORNO SOPRA CONTENUTI)
      Row = TableCliente.AddRow
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(50)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall
      Dim ObjBanca As New FunzioniAnagrafiche.Banca
      ' A bank code on the invoice must resolve to a bank. An unknown code throws and drops the
      ' rest of the header, including the delivery, shipping, carrier and parcel cells. The
      ' printed text is "Vs." followed by the bank label (not uppercased), a colon and the bank
      ' description.
      If TestataFattura.BancaCliente <> "" Then
        ObjBanca = FunzioniAnagrafiche.RecuperaBanca(DBData, TestataFattura.BancaCliente)
        If (ObjBanca.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaBanca_" & TestataFattura.BancaCliente)
      End If
      If (ObjBanca.Codice & "").Trim <> "" Then
        Text.AddContent("Vs." & If(Language.ContainsKey("bancacliente"), Language.Item("bancacliente"), "bancacliente") & ": " & ObjBanca.Descrizione)
      Else
        Text.AddContent(" ")
      End If

      '"modalitaconsegna"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(25)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall

      If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
        Dim DescrizioneInLingua As String = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modcons", TestataFattura.ModalitaConsegna, Intestatario.Lingua, True) & "").Trim

        If DescrizioneInLingua <> "" Then
          Text.AddContent(DescrizioneInLingua)
        Else
          Text.AddContent(CType(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True), String) & "")
        End If
      Else
        Text.AddContent(" ")
      End If

      '"modalitaspedizione"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(25)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall

      If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
        Dim DescrizioneInLingua As String = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, Intestatario.Lingua, True) & "").Trim

        If DescrizioneInLingua <> "" Then
          Text.AddContent(DescrizioneInLingua)
        Else
          Text.AddContent(CType(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True), String) & "")
        End If
      Else
        Text.AddContent(" ")
      End If


      'Ottavo rigo (Nome intestazioni)
      '"vettore"
      Row = TableCliente.AddRow
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(26)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("vettore") Then
        Text.AddContent(Language.Item("vettore").ToUpper)
      Else
        Text.AddContent("vettore")
      End If

      '"aspettobeni"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(40)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("aspettobeni") Then
        Text.AddContent(Language.Item("aspettobeni").ToUpper)
      Else
        Text.AddContent("aspettobeni")
      End If

      '"colli"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("colli") Then
        Text.AddContent(Language.Item("colli").ToUpper)
      Else
        Text.AddContent("colli")
      End If

      '"pallet"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmallS
      If Language.ContainsKey("pallet") Then
        Text.AddContent(Language.Item("pallet").ToUpper)
      Else
        Text.AddContent("pallet")
      End If

      'Nono rigo (VALORI RIGA 1)
      '"vettore"
      Row = TableCliente.AddRow
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(26)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall

      ' The carrier code is resolved to its RAGIONE field in an_enti. The trailing space before
      ' Trim makes a Nothing code count as blank.
      If (TestataFattura.Vettore & " ").Trim <> "" Then
        Text.AddContent((CType(Utility.GetCodeValue(DBData,
                                       "an_enti", TestataFattura.Vettore, "CODICE", "RAGIONE", True), String) & ""))
      Else
        Text.AddContent(" ")
      End If

      '"aspettobeni"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(40)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall
      ' Up to two appearance codes are resolved in an_aspbeni and printed on separate lines. The
      ' line break is added even when either code is blank.
      If (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim <> "" Then
        Text.AddContent((CType(Utility.GetCodeValue(DBData,
                                                   "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True), String) & ""))
      End If
      Text.AddContent(Environment.NewLine)

      If (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim <> "" Then
        Text.AddContent((CType(Utility.GetCodeValue(DBData,
                                                   "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True), String) & ""))
      End If

      '"colli"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall
      ' Parcels and pallets print as whole numbers with group separators (N0) only when greater
      ' than zero.
      If TestataFattura.Colli > 0 Then
        Text.AddContent(TestataFattura.Colli.ToString("N0"))
      Else
        Text.AddContent(" ")
      End If

      '"pallet"
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(17)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextSmall
      If TestataFattura.Pallet > 0 Then
        Text.AddContent(TestataFattura.Pallet.ToString("N0"))
      Else
        Text.AddContent(" ")
      End If

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

#Region "Corpo"

  ''' <summary>
  ''' Adds a row that holds the inner lines table, framed top and bottom, and fills it in order:
  ''' column header, data rows, divider, and a closing filler row. TotaleOmaggi and TotaleValMerce
  ''' pass by reference into the data pass, so the totals box can read them afterwards.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable,
                                ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita,
                                ByRef ListaImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi,
                                ByVal StampaImballi As Boolean, ByRef TotaleOmaggi As Decimal, ByRef TotaleValMerce As Decimal,
                                ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita)
    Try
      ' The lines table gets its own row of TableSec, after the header block that repeats on each
      ' page.
      Dim Row As Table.IRow = TablePrincipale.AddRow
      Dim Cell As Table.ICell = Row.AddCell
      Dim Table As Table.ITable = Cell.AddTable

      Dim CellP As Table.ICell

      Table.Spacings.Vertical = 3
      Table.Borders.Top = New Siberix.Report.Border(Pens.Black)
      Table.Borders.Bottom = New Siberix.Report.Border(Pens.Black)

      '***********************************************************************************************************************************
      'Intestazione
      '***********************************************************************************************************************************
      'Intestazione del corpo del documento
      PDF_Body_RigheDoc_Header(Table)

      '***********************************************************************************************************************************
      'INSERIMENTO DATI NON RAGGRUPPATI
      PDF_Body_RigheDoc_Dati(DBData, Table, TestataFattura, ListaImponibili, Intestatario, StampaImballi, TotaleOmaggi, TotaleValMerce, ObjCausale)

      PDF_Body_Divider(Table, TestataFattura)

      ' The filler row repeats the column borders with relative widths 50, 11, 11, 11, 11 and 6.
      ' Its first cell holds a stretcher with clearance 70, which lets this bordered row grow into
      ' the free space below the last line.
      Dim row2 As Table.IRow = Table.AddRow()
      CellP = row2.AddCell()
      CellP.Width = New RelativeWidth(50)
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Dim group As Siberix.Report.IGroup = CellP.AddGroup()
      Dim stretcher As Siberix.Report.IStretcher = group.AddStretcher()
      stretcher.Clearance = 70

      CellP = row2.AddCell()
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)
      CellP = row2.AddCell()
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)
      CellP = row2.AddCell()
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)
      CellP = row2.AddCell()
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)
      CellP = row2.AddCell()
      CellP.Width = New RelativeWidth(6)
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#Region "Intestazione"

  ''' <summary>
  ''' Builds the repeating column header: six cells with the Firmblu3 fill and white 6-point bold
  ''' labels, widths 50, 11, 11, 11, 11 and 6, summing to 100. Data, note, reference, advance and
  ''' filler rows all use the same column boundaries, so a width change here has to be repeated in
  ''' each of them.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
    Try
      Dim StyleTextWhite As New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.White)
      Dim StyleTextWhiteS As New Siberix.Report.Text.Style(New Font("Arial", 6, FontStyle.Bold), Brushes.White)
      Dim Firmblu3 = New SolidColorBrush(New Siberix.Graphics.Color(0, 27, 203))

      Dim HeaderF As Siberix.Report.Table.IHeader
      Dim CellP As Table.ICell

      Dim TableHeader As Siberix.Report.Table.ITable
      Dim Row As Siberix.Report.Table.IRow
      Dim Cell As Table.ICell
      Dim Text As Siberix.Report.Text.IText

      ' Repeat on the lines table header repeats the column labels on every page the lines span.
      HeaderF = TablePrincipale.Header
      HeaderF.Repeat = True
      CellP = HeaderF.AddCell

      'COLONNE MOVIMENTI
      TableHeader = CellP.AddTable
      TableHeader.Spacings.All = 0
      Row = TableHeader.AddRow
      Cell = Row.AddCell
      Cell.Background.Brush = Firmblu3
      Cell.Width = New RelativeWidth(50)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Cell.Paddings.Vertical = 3
      Cell.Paddings.Horizontal = 3
      Cell.Alignment.Vertical = Alignment.Middle
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleTextWhiteS

      If Language.ContainsKey("descrizione") Then
        Text.AddContent(Language.Item("descrizione").ToUpper)
      Else
        Text.AddContent("descrizione")
      End If

      Cell = Row.AddCell
      Cell.Background.Brush = Firmblu3
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Cell.Width = New RelativeWidth(11)
      Cell.Paddings.Vertical = 3
      Cell.Paddings.Horizontal = 3
      Cell.Alignment.Vertical = Alignment.Middle
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Center
      Text.Style = StyleTextWhiteS
      If Language.ContainsKey("quantita") Then
        Text.AddContent(Language.Item("quantita").ToUpper)
      Else
        Text.AddContent("quantita")
      End If

      Cell = Row.AddCell
      Cell.Background.Brush = Firmblu3
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Cell.Width = New RelativeWidth(11)
      Cell.Paddings.Vertical = 3
      Cell.Paddings.Horizontal = 3
      Cell.Alignment.Vertical = Alignment.Middle
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Center
      Text.Style = StyleTextWhiteS
      If Language.ContainsKey("prezzolistino") Then
        Text.AddContent(Language.Item("prezzolistino").ToUpper)
      Else
        Text.AddContent("prezzolistino")
      End If

      Cell = Row.AddCell
      Cell.Background.Brush = Firmblu3
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Cell.Width = New RelativeWidth(11)
      Cell.Paddings.Vertical = 3
      Cell.Paddings.Horizontal = 3
      Cell.Alignment.Vertical = Alignment.Middle
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Center
      Text.Style = StyleTextWhiteS
      If Language.ContainsKey("nettounitario") Then
        Text.AddContent(Language.Item("nettounitario").ToUpper)
      Else
        Text.AddContent("nettounitario")
      End If

      Cell = Row.AddCell
      Cell.Background.Brush = Firmblu3
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Cell.Width = New RelativeWidth(11)
      Cell.Paddings.Vertical = 3
      Cell.Paddings.Horizontal = 3
      Cell.Alignment.Vertical = Alignment.Middle
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Center
      Text.Style = StyleTextWhiteS
      If Language.ContainsKey("totalenetto") Then
        Text.AddContent(Language.Item("totalenetto").ToUpper)
      Else
        Text.AddContent("totalenetto")
      End If

      Cell = Row.AddCell
      Cell.Background.Brush = Firmblu3
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Width = New RelativeWidth(6)
      Cell.Paddings.Vertical = 3
      Cell.Paddings.Horizontal = 3
      Cell.Alignment.Vertical = Alignment.Middle
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Center
      Text.Style = StyleTextWhiteS
      If Language.ContainsKey("iva") Then
        Text.AddContent(Language.Item("iva").ToUpper)
      Else
        Text.AddContent("iva")
      End If

      HeaderF.Repeat = True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

#Region "Dati"

#Region "Riferimenti, ordini"

  ''' <summary>
  ''' Writes a reference row for a delivery note ahead of its lines and returns the note's date
  ''' through DataDDT. The text is "DDT number DEL date - ", followed, when the note has an original
  ''' holder, by the optional flow code with a slash, then the holder code and name. An unknown key
  ''' throws before the row is added and before DataDDT changes.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable,
                                                    ByVal ChiaveDDT As Integer, ByRef DataDDT As Integer)
    Try
      Dim FunzDDT As New PWKernel.FunzioniDDTVendita(Login)
      Dim TestataDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita = FunzDDT.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
      If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")
      DataDDT = TestataDDT.DataDDT

      ' Flow parameters of the note's original holder supply CodNad. It is printed only when the
      ' parameters record exists (Codice greater than 0) and CodNad is not blank.
      Dim ParametriFlussi As FunzioniElementi.ParametriFlussi = FunzioniElementi.PrelevaAnagraficaParametriFlussi(DBData, TestataDDT.IntestatarioOriginale)

      'Stili
      Dim StyleTextSmall As New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Underline), Brushes.Black)
      StyleTextSmall.Font.Bold = True

      'Tabella e righello per contenere le note e separarle dal resto del contenuto
      Dim RowP As Siberix.Report.Table.IRow
      Dim CellB As Table.ICell
      Dim TextB As Siberix.Report.Text.IText

      'RIGHELLO DI SEPARAZIONE
      RowP = Table.AddRow

      CellB = RowP.AddCell
      CellB.Width = New RelativeWidth(50)
      CellB.Borders.Left = New Siberix.Report.Border(Pens.Black)
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Paddings.Top = 8
      CellB.Paddings.Bottom = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Near
      TextB.Style = StyleTextSmall

      Dim TestoByRif = ""
      If Language.ContainsKey("ddt") Then
        TestoByRif = Language.Item("ddt").ToUpper
      Else
        TestoByRif = "ddt"
      End If

      ' Worked example with no translations: note 45 for holder C01 with flow code 99 reads "ddt
      ' 45 del", then the date as dd/MM/yyyy, then "- 99 / C01" and the holder name.
      TestoByRif &= " " & TestataDDT.NumeroDDT & " "

      If Language.ContainsKey("del") Then
        TestoByRif &= Language.Item("del").ToUpper
      Else
        TestoByRif &= "del"
      End If

      ' The delivery-note date is parsed without a validity check. A value not in yyyyMMdd form
      ' throws after the row and its first text block exist, leaving that cell empty and the other
      ' five cells out.
      TestoByRif &= " " & Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & " - "

      'intestatario originale e riferimento cliente destinatario
      If (TestataDDT.IntestatarioOriginale & "").Trim <> "" Then
        If ParametriFlussi.Codice > 0 AndAlso (ParametriFlussi.CodNad & "").Trim <> "" Then
          TestoByRif &= ParametriFlussi.CodNad & " / "
        End If
        TestoByRif &= TestataDDT.IntestatarioOriginale & " " & Utility.GetCodeValue(DBData, "an_enti", TestataDDT.IntestatarioOriginale, "CODICE", "RAGIONE", True) & ""
      End If

      TextB.AddContent(TestoByRif)

      'ASPETTO ESTERIORE DEI BENI
      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent(" ")

      'COLLI
      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")

      'PALLET
      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")

      'TOTALE PESO
      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")

      CellB = RowP.AddCell
      CellB.Width = New RelativeWidth(6)
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Same layout as the delivery-note reference, for a sales order. The text is "NSCONFERMA number
  ''' DEL date" in underlined 8-point type that is not made bold, and the order date returns through
  ''' DataOrdine.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_RiferimentiOrdine(ByRef DBData As OdbcConnection,
                                                       ByRef Table As Siberix.Report.Table.ITable,
                                                       ByVal ChiaveOrdine As Integer,
                                                       ByRef DataOrdine As Integer)
    Try
      Dim FunzOrd As New PWKernel.FunzioniOrdiniVendita(Login)
      Dim TestataOrdine As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = FunzOrd.RecuperaTestataOrdineVendita(DBData, ChiaveOrdine)
      ' An unknown order key throws before the row is added, so DataOrdine keeps the value the
      ' caller passed in.
      If TestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita")
      DataOrdine = TestataOrdine.DataOrdine
      'Stili
      Dim StyleTextSmall As New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Underline), Brushes.Black)

      'Tabella e righello per contenere le note e separarle dal resto del contenuto
      Dim RowP As Siberix.Report.Table.IRow
      Dim CellB As Table.ICell
      Dim TextB As Siberix.Report.Text.IText

      'RIGHELLO DI SEPARAZIONE
      RowP = Table.AddRow

      CellB = RowP.AddCell
      CellB.Width = New RelativeWidth(50)
      CellB.Borders.Left = New Siberix.Report.Border(Pens.Black)
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Paddings.Top = 8
      CellB.Paddings.Bottom = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Near
      TextB.Style = StyleTextSmall

      Dim TestoByRif = ""
      If Language.ContainsKey("nsconferma") Then
        TestoByRif &= Language.Item("nsconferma").ToUpper
      Else
        TestoByRif &= "nsconferma"
      End If

      TestoByRif &= " " & TestataOrdine.NumeroOrdine & " "

      If Language.ContainsKey("del") Then
        TestoByRif &= Language.Item("del").ToUpper
      Else
        TestoByRif &= "del"
      End If

      ' The order date is parsed without a validity check; a bad value throws after the row exists
      ' and before its text is set.
      TestoByRif &= " " & Date.ParseExact(TestataOrdine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
      TextB.AddContent(TestoByRif)

      'ASPETTO ESTERIORE DEI BENI
      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent(" ")

      'COLLI
      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")

      'PALLET
      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")

      'TOTALE PESO
      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")

      CellB = RowP.AddCell
      CellB.Width = New RelativeWidth(6)
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Bottom
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Adds an italic row with the line's references: the label (not uppercased), a colon, then the
  ''' reference text and, when Utility.IsDate accepts DataRiferimenti, "del" and the date as
  ''' dd/MM/yyyy. With blank references only the label and colon are printed. The caller adds this
  ''' row only when the text or the date differs from the previous line.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable,
                                                 ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
    Try
      'Stili
      Dim StyleTextSmall As New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Italic), Brushes.Black)

      'Tabella e righello per contenere le note e separarle dal resto del contenuto
      Dim RowP As Siberix.Report.Table.IRow
      Dim CellB As Table.ICell
      Dim TextB As Siberix.Report.Text.IText

      'RIGHELLO DI SEPARAZIONE
      RowP = Table.AddRow

      CellB = RowP.AddCell
      CellB.Width = New RelativeWidth(50)
      CellB.Borders.Left = New Siberix.Report.Border(Pens.Black)
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Paddings.Top = 1
      CellB.Paddings.Bottom = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Middle
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Near
      TextB.Style = StyleTextSmall

      Dim stringToPrint As String = ""
      If Language.ContainsKey("riferimenti") Then
        stringToPrint = Language.Item("riferimenti")
      Else
        stringToPrint = "riferimenti"
      End If
      stringToPrint &= ": "
      If (RigaFattura.Riferimenti & "").Trim <> "" Then
        stringToPrint &= RigaFattura.Riferimenti
        stringToPrint &= " "
        If Utility.IsDate(RigaFattura.DataRiferimenti) Then
          If Language.ContainsKey("del") Then
            stringToPrint &= Language.Item("del")
          Else
            stringToPrint &= "del"
          End If
          stringToPrint &= " " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
        End If
      End If
      TextB.AddContent(stringToPrint)

      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Middle
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Center
      TextB.Style = StyleTextSmall
      TextB.AddContent(" ")

      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Middle
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")

      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Middle
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")

      CellB = RowP.AddCell
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Width = New RelativeWidth(11)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Middle
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")

      CellB = RowP.AddCell
      CellB.Width = New RelativeWidth(6)
      CellB.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellB.Paddings.Vertical = 3
      CellB.Paddings.Horizontal = 3
      CellB.Alignment.Vertical = Alignment.Middle
      TextB = CellB.AddText
      TextB.Alignment.Horizontal = Alignment.Far
      TextB.Style = StyleTextSmall
      TextB.AddContent("")
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

  ''' <summary>
  ''' Renders everything between the column header and the divider: header-position notes, then each
  ''' invoice line with its DDT, order and reference rows, discount row and detailed notes, then
  ''' bottom notes and advance payments. It also accumulates TotaleValMerce and TotaleOmaggi for the
  ''' totals box. An exception anywhere is logged and ends the pass, so every later line, note and
  ''' advance is missing from the file.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable,
                                     ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita,
                                     ByRef ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi,
                                     ByVal StampaImballi As Boolean, ByRef TotaleOmaggi As Decimal, ByRef TotaleValMerce As Decimal,
                                     ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita)
    Try
      Dim FunzioniLingue As New PWKernel.FunzioniLingue(Login)
      Dim FunzProd As New PWKernel.FunzioniProdotti(Login)

      Dim RowP As Siberix.Report.Table.IRow
      Dim CellP As Table.ICell
      Dim Text As Siberix.Report.Text.IText

      Dim StyleText As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
      Dim StyleTextBold As New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
      Dim StyleTextSmall As New Siberix.Report.Text.Style(New Font("Arial", 6), Brushes.Black)

      'Questa variabile inizialmente la settiamo a 0 perchè nel momento in cui esiste almeno una nota,
      'riportata a fattura o meno, la variabile viene popolata dalla nota, e quindi DatoNotoRigaFattura
      'avrà il número della nota utilizzata.
      Dim DatoNotoRigaFattura As String = 0

      '***********************************************************************************************************************************
      'NOTE RAGGRUPPATE
      Dim ListaNoteRaggruppate = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.ElencoClassi, FunzioniCommenti.NoteDaRecuperare.TutteLeNote)
      ' Header notes print in two passes over the same list: first each note flagged for the
      ' invoice at TESTATA that is not an order reference, then the order-reference ones.
      ' primanota is reset before each pass and cleared by the first printed note, so each group's
      ' first note gets the larger top padding.
      Dim primanota As Boolean = True
      For Each NotaAttuale As FunzioniCommenti.Nota In ListaNoteRaggruppate
        If (NotaAttuale.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso
         (NotaAttuale.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" AndAlso
         NotaAttuale.CampiCodice("TIPONOTA") <> FunzioniCommenti.TipoNota.Riferimento_ordine Then
          PDF_Body_RigheDoc_Dati_Nota(Table, NotaAttuale.Nota, primanota,
                                      NotaAttuale.CampiCodice("TIPONOTA"))
        End If
      Next
      primanota = True
      For Each NotaAttuale As FunzioniCommenti.Nota In ListaNoteRaggruppate
        If (NotaAttuale.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso
         (NotaAttuale.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" AndAlso
         NotaAttuale.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Riferimento_ordine Then
          PDF_Body_RigheDoc_Dati_Nota(Table, NotaAttuale.Nota, primanota,
                                      NotaAttuale.CampiCodice("TIPONOTA"))
        End If
      Next

      ' State carried from line to line: the previous DDT and order keys as strings, and the
      ' previous reference text and date. A reference row prints only when these change, so
      ' grouping only collapses consecutive lines.
      Dim ChiaveDDTPrec As String = ""
      Dim ChiaveOrdinePrec As String = ""
      Dim QtaDiff As Decimal = 0
      Dim QtaOrd As Decimal = 0
      Dim Prodotto As String = ""
      Dim RifOrdine As Boolean = False

      Dim RiferimentoPrec As String = ""
      Dim DataRifPrec As Integer = 0
      Dim DataDDT As Integer = 0
      Dim DataOrdine As Integer = 0

      '***********************************************************************************************************************************
      'Righe del corpo del documento
      Dim ListaRighe = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "",
                                                                          True, FunzioniCommenti.ModalitaRestituzioneNota.NoNote)
      For Each RigaAttuale As FunzioniFattureVendita.RigaFattura In ListaRighe

        ' A change of DDT key starts a new group: a positive key prints the delivery-note row,
        ' while zero or less resets DataDDT. The reference tracking is cleared as well, so the
        ' first line of the new group shows its references again unless they are blank. Example:
        ' lines with DDT keys 5, 5 and 7 produce two delivery-note rows, before the first and the
        ' third line.
        If ChiaveDDTPrec <> RigaAttuale.ChiaveDDT.ToString Then
          ChiaveDDTPrec = RigaAttuale.ChiaveDDT.ToString
          If Integer.Parse(ChiaveDDTPrec) > 0 Then
            PDF_Body_RigheDoc_Dati_RiferimentiDDT(DBData, Table, ChiaveDDTPrec, DataDDT)
          Else
            DataDDT = 0
          End If
          RiferimentoPrec = ""
          DataRifPrec = 0
        End If

        ' Order keys are tracked apart from DDT keys and do not clear the reference tracking; a
        ' positive key prints the order reference row.
        If ChiaveOrdinePrec <> RigaAttuale.ChiaveOrdine.ToString Then
          ChiaveOrdinePrec = RigaAttuale.ChiaveOrdine.ToString
          If Integer.Parse(ChiaveOrdinePrec) > 0 Then
            PDF_Body_RigheDoc_Dati_RiferimentiOrdine(DBData, Table, ChiaveOrdinePrec, DataOrdine)
          Else
            DataOrdine = 0
          End If
        End If

        ' The starting values "" and 0 mean a first line with no reference text and a zero date
        ' prints no reference row.
        If RigaAttuale.Riferimenti <> RiferimentoPrec OrElse RigaAttuale.DataRiferimenti <> DataRifPrec Then
          PDF_Body_RigheDoc_Dati_Riferimenti(Table, RigaAttuale)
        End If

        RiferimentoPrec = RigaAttuale.Riferimenti
        DataRifPrec = RigaAttuale.DataRiferimenti

        RowP = Table.AddRow

        '------------------------------------------------------------------
        'DESCRIZIONI-------------------------------------------------------
        CellP = RowP.AddCell
        CellP.Width = New RelativeWidth(50)
        CellP.Borders.Left = New Siberix.Report.Border(Pens.Black)
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        CellP.Paddings.Top = 5
        CellP.Paddings.Horizontal = 3
        CellP.Alignment.Vertical = Alignment.Bottom

        Text = CellP.AddText
        Text.Alignment.Horizontal = Alignment.Near
        Text.Style = StyleText

        Dim ObjProdotto As PWKernel.FunzioniProdotti.Prodotto
        ' Only product and discount lines get a bold description, the discount row and a
        ' contribution to net goods. Comment, contract-reference and order-reference lines print
        ' their description text only.
        Select Case RigaAttuale.TipoRiga
          Case TipoRigaCicloAttivo.Prodotto, TipoRigaCicloAttivo.Sconto
            Text.Style = StyleTextBold
            Dim DescrizioneRiga As String = ""

            If RigaAttuale.TipoRiga = TipoRigaCicloAttivo.Prodotto Then

              ' The product is loaded with the two True flags as passed. Its DescrizioniInLingua
              ' list drives the description below.
              ObjProdotto = FunzProd.PrelevaProdotto(DBData, RigaAttuale.Prodotto, True, True)


              ' Description choice for products: the first entry whose language matches the
              ' holder's, ignoring case, with principal or additional type wins. When the holder
              ' has no language, nation code 82 takes the first IT entry and any other nation the
              ' first EN entry, whatever their type. With no entries, the line's own description
              ' is used.
              If Not ObjProdotto.DescrizioniInLingua Is Nothing AndAlso ObjProdotto.DescrizioniInLingua.Count > 0 Then
                For Each ValAnagraficaPic As PWKernel.FunzioniProdotti.DescrizioneProdotto In ObjProdotto.DescrizioniInLingua
                  If ValAnagraficaPic.Lingua.ToLower = Intestatario.Lingua.ToLower AndAlso
                   (ValAnagraficaPic.TipoDescrizione = FunzioniProdotti.TipoDesc.Descrizione_aggiuntiva OrElse
                   ValAnagraficaPic.TipoDescrizione = FunzioniProdotti.TipoDesc.Descrizione_Principale) Then
                    DescrizioneRiga = RigaAttuale.Prodotto & " " & ValAnagraficaPic.Valore
                    Exit For
                  Else
                    If Intestatario.Lingua = "" Then
                      If Intestatario.Nazione <> 82 Then
                        If ValAnagraficaPic.Lingua = "EN" Then
                          DescrizioneRiga = RigaAttuale.Prodotto & " " & ValAnagraficaPic.Valore
                          Exit For
                        End If
                      Else
                        If ValAnagraficaPic.Lingua = "IT" Then
                          DescrizioneRiga = RigaAttuale.Prodotto & " " & ValAnagraficaPic.Valore
                          Exit For
                        End If
                      End If
                    End If
                  End If
                Next
              Else
                DescrizioneRiga = RigaAttuale.Prodotto & " " & RigaAttuale.DescrizioneProdotto
              End If
            ElseIf RigaAttuale.TipoRiga = TipoRigaCicloAttivo.Sconto Then
              ' Discount lines get no code prefix, only a space followed by the line description.
              DescrizioneRiga &= " " & RigaAttuale.DescrizioneProdotto
            End If

            ' Net goods add each product or discount line's amount minus its payment discount,
            ' each rounded to 2 places away from zero. Free lines are skipped, and so is every
            ' line under a causale that inverts the tax amount. Example: VaTot 10.005 and
            ' VaScontoPag 0.204 add 10.01 - 0.20 = 9.81.
            If Not ObjCausale.InvertiImportoImposta AndAlso Not RigaAttuale.Omaggio Then
              TotaleValMerce += Math.Round(RigaAttuale.VaTot, 2, MidpointRounding.AwayFromZero) - Math.Round(RigaAttuale.VaScontoPag, 2, MidpointRounding.AwayFromZero)
            End If

            ' Falls back to code plus line description when no language entry matched or the
            ' chosen text is blank.
            If (DescrizioneRiga & "").Trim = "" Then DescrizioneRiga = RigaAttuale.Prodotto & " " & RigaAttuale.DescrizioneProdotto
            ' The discount row added right after this is appended to the table below this line's
            ' row, while the remaining cells in this loop still go into RowP, so the discount row
            ' prints under the line.
            Text.AddContent(DescrizioneRiga)

            'SCONTI TESTATA
            PDF_Body_RigheDoc_Dati_Sconti(DBData, Table, RigaAttuale)
          Case TipoRigaCicloAttivo.Commento, TipoRigaCicloAttivo.Riferimento_contratto, TipoRigaCicloAttivo.Riferimento_Ordine
            Text.AddContent(RigaAttuale.DescrizioneProdotto)
        End Select

        '------------------------------------------------------------------
        'UNITA DI MISURA---------------------------------------------------
        CellP = RowP.AddCell
        ' The unit (4) and quantity (7) cells together span the 11-wide quantity column of the
        ' header. Both stay empty for lines that are neither products nor discounts.
        CellP.Width = New RelativeWidth(4)
        CellP.Paddings.Top = 5
        CellP.Paddings.Horizontal = 1
        CellP.Alignment.Vertical = Alignment.Bottom
        If RigaAttuale.TipoRiga = TipoRigaCicloAttivo.Sconto OrElse RigaAttuale.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
          Text = CellP.AddText
          Text.Alignment.Horizontal = Alignment.Near
          Text.Style = StyleText
          Text.AddContent(RigaAttuale.UnitaMisura)
        End If

        '------------------------------------------------------------------
        'QUANTITA----------------------------------------------------------
        CellP = RowP.AddCell
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        CellP.Width = New RelativeWidth(7)
        CellP.Paddings.Top = 5
        CellP.Paddings.Horizontal = 3
        CellP.Alignment.Vertical = Alignment.Bottom
        If RigaAttuale.TipoRiga = TipoRigaCicloAttivo.Sconto OrElse RigaAttuale.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
          Text = CellP.AddText
          Text.Alignment.Horizontal = Alignment.Far
          Text.Style = StyleText
          ' Quantity uses the configured quantity decimals, e.g. "N2" by default.
          Text.AddContent(RigaAttuale.Quantita.ToString("N" & NumeroDecimaliQta))
        End If

        '------------------------------------------------------------------
        'PREZZO UNITARIO---------------------------------------------------
        CellP = RowP.AddCell
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        CellP.Width = New RelativeWidth(11)
        CellP.Paddings.Top = 5
        CellP.Paddings.Horizontal = 3
        CellP.Alignment.Vertical = Alignment.Bottom
        Text = CellP.AddText
        Text.Alignment.Horizontal = Alignment.Far
        Text.Style = StyleText
        ' Unit price, and the net unit price from CalcolaPrezzoNettoRigaFatVen below, are printed
        ' for every line type except order references, comment lines included, using the
        ' configured value decimals.
        If RigaAttuale.TipoRiga <> TipoRigaCicloAttivo.Riferimento_Ordine Then
          Text.AddContent(RigaAttuale.Prezzo.ToString("N" & NumeroDecimaliValori))
        End If

        'SCONTI TESTATA
        '------------------------------------------------------------------
        'PREZZO UNITARIO SCONTATO-----------------------------------------
        CellP = RowP.AddCell
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        CellP.Width = New RelativeWidth(11)
        CellP.Paddings.Top = 5
        CellP.Paddings.Horizontal = 3
        CellP.Alignment.Vertical = Alignment.Bottom
        Text = CellP.AddText
        Text.Alignment.Horizontal = Alignment.Far
        Text.Style = StyleText
        If RigaAttuale.TipoRiga <> TipoRigaCicloAttivo.Riferimento_Ordine Then
          Text.AddContent(FunzioniFattureVendita.CalcolaPrezzoNettoRigaFatVen(RigaAttuale).ToString("N" & NumeroDecimaliValori))
        End If

        '------------------------------------------------------------------
        'IMPONIBILE--------------------------------------------------------
        CellP = RowP.AddCell
        CellP.Width = New RelativeWidth(11)
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        CellP.Paddings.Top = 5
        CellP.Paddings.Horizontal = 3
        CellP.Alignment.Vertical = Alignment.Bottom
        Text = CellP.AddText
        Text.Alignment.Horizontal = Alignment.Far
        Text.Style = StyleText
        ' Amount column: a causale that inverts the tax shows zero for every line. A free line
        ' shows the omaggio label in 6-point type and adds its full VaTot to TotaleOmaggi. Other
        ' lines, except order references, show VaTot through Math.Round's default to-even
        ' rounding, so 10.005 prints 10.00 here while counting as 10.01 in net goods.
        If ObjCausale.InvertiImportoImposta Then
          Text.AddContent(Math.Round(Decimal.Zero, 2).ToString("N2"))
        ElseIf RigaAttuale.Omaggio Then
          Text.Style = StyleTextSmall
          If Language.ContainsKey("omaggio") Then
            Text.AddContent(Language.Item("omaggio").ToUpper)
          Else
            Text.AddContent("omaggio")
          End If
          TotaleOmaggi += RigaAttuale.VaTot
        Else
          If RigaAttuale.TipoRiga <> TipoRigaCicloAttivo.Riferimento_Ordine Then
            Text.AddContent(Math.Round(RigaAttuale.VaTot, 2).ToString("N2"))
          End If
        End If

        '------------------------------------------------------------------
        'CODICE IVA--------------------------------------------------------
        CellP = RowP.AddCell
        CellP.Width = New RelativeWidth(6)
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        CellP.Paddings.Top = 5
        CellP.Paddings.Horizontal = 3
        CellP.Alignment.Vertical = Alignment.Bottom
        Text = CellP.AddText
        Text.Alignment.Horizontal = Alignment.Far
        Text.Style = StyleText
        ' The VAT code is shown as stored for every line except order references. After this cell,
        ' the line's own notes follow as separate rows.
        If RigaAttuale.TipoRiga <> TipoRigaCicloAttivo.Riferimento_Ordine Then
          Text.AddContent(RigaAttuale.CodiceIva)
        End If

        '------------------------------------------------------------------
        'NOTE DETTAGLIATE DELLE RIGHE DELLA FATTURA -----------------------
        '------------------------------------------------------------------
        PDF_Body_RigheDoc_Dati_RigaDettagliata(DBData, Table, RigaAttuale)
      Next

      'NOTE SUL FONDO
      primanota = True
      ' Bottom notes come in the reverse order of the header ones: order-reference notes at FONDO
      ' first, then the others, with each group restarting the first-note padding.
      For Each NotaAttuale As FunzioniCommenti.Nota In ListaNoteRaggruppate
        If (NotaAttuale.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso
          (NotaAttuale.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" AndAlso
         NotaAttuale.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Riferimento_ordine Then
          PDF_Body_RigheDoc_Dati_Nota(Table, NotaAttuale.Nota, primanota,
                                      NotaAttuale.CampiCodice("TIPONOTA"))
        End If
      Next

      primanota = True
      For Each NotaAttuale As FunzioniCommenti.Nota In ListaNoteRaggruppate
        If (NotaAttuale.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso
          (NotaAttuale.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" AndAlso
         NotaAttuale.CampiCodice("TIPONOTA") <> FunzioniCommenti.TipoNota.Riferimento_ordine Then
          PDF_Body_RigheDoc_Dati_Nota(Table, NotaAttuale.Nota, primanota,
                                      NotaAttuale.CampiCodice("TIPONOTA"))
        End If
      Next

      Dim PrimoRigoAcconti As Boolean = True
      ' Advance payments are read straight from dt_fatven_acco for this invoice key. Each row
      ' prints the giapagatoindata label, its DATA in yyyyMMdd form as dd/MM/yyyy, and VALORE
      ' formatted N. Only the first row gets 10 points of top padding to set it apart from the
      ' notes. An unparsable date or value throws and ends the pass.
      Dim SQL As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
      Dim Ocmd As New OdbcCommand(SQL, DBData)
      Dim OdbcDataAdapter As New OdbcDataAdapter(Ocmd)
      Dim DtTestata As New DataTable
      OdbcDataAdapter.Fill(DtTestata)

      For Each Riga As DataRow In DtTestata.Rows
        RowP = Table.AddRow

        '------------------------------------------------------------------
        'DESCRIZIONE ACCONTO-----------------------------------------------
        CellP = RowP.AddCell
        CellP.Width = New RelativeWidth(50)
        CellP.Borders.Left = New Siberix.Report.Border(Pens.Black)
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        If PrimoRigoAcconti Then
          CellP.Paddings.Top = 10
          CellP.Paddings.Bottom = 3
        Else
          CellP.Paddings.Vertical = 3
        End If

        CellP.Paddings.Horizontal = 6
        CellP.Alignment.Vertical = Alignment.Bottom
        Text = CellP.AddText
        Text.Style = StyleText
        Text.Alignment.Horizontal = Alignment.Near
        If Language.ContainsKey("giapagatoindata") Then
          DatoNotoRigaFattura = Language.Item("giapagatoindata").ToUpper
        Else
          DatoNotoRigaFattura = "giapagatoindata"
        End If
        Text.AddContent(DatoNotoRigaFattura & " " & Date.ParseExact(Riga("DATA"), "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(Riga("VALORE")).ToString("N"))

        '------------------------------------------------------------------
        'UNITA DI MISURA---------------------------------------------------
        CellP = RowP.AddCell
        ' The five trailing cells only repeat the column borders, with widths 11, 11, 11, 11 and
        ' 6.
        CellP.Paddings.Vertical = 3
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        CellP.Width = New RelativeWidth(11)

        '------------------------------------------------------------------
        'QUANTITA----------------------------------------------------------
        CellP = RowP.AddCell
        CellP.Paddings.Vertical = 3
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        CellP.Width = New RelativeWidth(11)

        '------------------------------------------------------------------
        'PREZZO UNITARIO---------------------------------------------------
        CellP = RowP.AddCell
        CellP.Paddings.Vertical = 3
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        CellP.Width = New RelativeWidth(11)

        'SCONTI TESTATA
        '------------------------------------------------------------------
        'PREZZO UNITARIO SCONTATO-----------------------------------------
        CellP = RowP.AddCell
        CellP.Paddings.Vertical = 3
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        CellP.Width = New RelativeWidth(11)

        '------------------------------------------------------------------
        'IMPONIBILE--------------------------------------------------------
        CellP = RowP.AddCell
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
        CellP.Paddings.Vertical = 3
        CellP.Width = New RelativeWidth(6)

        'Annulliamo la variabile cosi che le prossime iterazioni vengano ignorate
        PrimoRigoAcconti = False
      Next

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Prints a line's notes below it as italic 7-point rich-text rows indented 8 points, for notes
  ''' whose RIPORTASUFATTURA field reads "true" after trimming and ignoring case and whose type
  ''' differs from Rifeimento_tecnico. The remaining cells only carry borders.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_RigaDettagliata(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable,
                                                     ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
    Try
      Dim StyleText As New Siberix.Report.Text.Style(New Font("Arial", 7, FontStyle.Italic), Brushes.Black)
      For Each NotaAtt As FunzioniCommenti.Nota In RigaFattura.ListaNote
        If (NotaAtt.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso
         ("0" & NotaAtt.CampiCodice("TIPONOTA")).Trim <> FunzioniCommenti.TipoNota.Rifeimento_tecnico Then
          Dim RowP As Siberix.Report.Table.IRow
          Dim CellP As Table.ICell

          Dim Text As Siberix.Report.Text.IText

          'Corpo del documento
          RowP = Table.AddRow

          '------------------------------------------------------------------
          'NOTE DETTAGLIATE--------------------------------------------------
          CellP = RowP.AddCell
          CellP.Width = New RelativeWidth(50)
          CellP.Borders.Left = New Siberix.Report.Border(Pens.Black)
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Paddings.Right = 3
          CellP.Paddings.Left = 8
          CellP.Alignment.Vertical = Alignment.Middle
          Text = CellP.AddText()
          Text.Alignment.Horizontal = Alignment.Near
          Text.Style = StyleText
          Text.AddRichContent(NotaAtt.Nota)

          '------------------------------------------------------------------
          'UNITA DI MISURA---------------------------------------------------
          CellP = RowP.AddCell
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Width = New RelativeWidth(11)

          '------------------------------------------------------------------
          'QUANTITA----------------------------------------------------------
          CellP = RowP.AddCell
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Width = New RelativeWidth(11)

          '------------------------------------------------------------------
          'PREZZO UNITARIO---------------------------------------------------
          CellP = RowP.AddCell
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Width = New RelativeWidth(11)

          'SCONTI TESTATA
          '------------------------------------------------------------------
          'PREZZO UNITARIO SCONTATO-----------------------------------------
          CellP = RowP.AddCell
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Width = New RelativeWidth(11)

          '------------------------------------------------------------------
          'IMPONIBILE--------------------------------------------------------
          CellP = RowP.AddCell
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Width = New RelativeWidth(6)
        End If
      Next
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Adds one row per packing component of type Imballo with a non-blank code. It reads "packing:"
  ''' with the package count, the component description from an_prod, "for", the assigned quantity
  ''' and the line's unit. Both counts are N0, and other component types are skipped.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_Imballi(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
    Try
      Dim StyleText As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)

      Dim RowP As Siberix.Report.Table.IRow
      Dim CellP As Table.ICell

      Dim Text As Siberix.Report.Text.IText

      Dim ImballiRighe As ArrayList = FunzioniFattureVendita.RecuperaImballiRigaFattura(DBData, RigaFattura.Chiave)

      For Each ImballoAttuale As FunzioniFattureVendita.ImballoRigaFattura In ImballiRighe
        If (ImballoAttuale.CodiceComponente & "").Trim <> "" AndAlso
           ImballoAttuale.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Imballo Then
          'Corpo del documento
          RowP = Table.AddRow

          '------------------------------------------------------------------
          'NOTE DETTAGLIATE--------------------------------------------------
          CellP = RowP.AddCell
          CellP.Width = New RelativeWidth(50)
          CellP.Borders.Left = New Siberix.Report.Border(Pens.Black)
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Paddings.Right = 3
          CellP.Paddings.Left = 10
          CellP.Alignment.Vertical = Alignment.Bottom
          Text = CellP.AddText()
          Text.Alignment.Horizontal = Alignment.Near
          Text.Style = StyleText
          ' Example: 3 packages of a component described as Box, assigned 120 of a line measured
          ' in PZ, give "packing: 3 Box for 120 PZ".
          Text.AddContent("packing: " & ImballoAttuale.QuantitaImballi.ToString("N0") & " " & CType(Utility.GetCodeValue(DBData, "an_prod", ImballoAttuale.CodiceComponente, "CODICE", "DESCRIZIONE", True), String) & " for " & ImballoAttuale.QuantitaAssegnata.ToString("N0") & " " & RigaFattura.UnitaMisura)

          '------------------------------------------------------------------
          'UNITA DI MISURA---------------------------------------------------
          CellP = RowP.AddCell
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Width = New RelativeWidth(11)

          '------------------------------------------------------------------
          'QUANTITA----------------------------------------------------------
          CellP = RowP.AddCell
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Width = New RelativeWidth(11)

          '------------------------------------------------------------------
          'PREZZO UNITARIO---------------------------------------------------
          CellP = RowP.AddCell
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Width = New RelativeWidth(11)

          'SCONTI TESTATA
          '------------------------------------------------------------------
          'PREZZO UNITARIO SCONTATO-----------------------------------------
          CellP = RowP.AddCell
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Width = New RelativeWidth(11)

          '------------------------------------------------------------------
          'IMPONIBILE--------------------------------------------------------
          CellP = RowP.AddCell
          CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
          CellP.Width = New RelativeWidth(6)
        End If
      Next

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Adds the discount row under a product or discount line: the sconto label (not uppercased)
  ''' followed by the non-zero percentages among Sconto1 to Sconto9, comma-separated with
  ''' NumeroDecimaliSconti places. The row is added even when all nine are zero; its text is then
  ''' empty.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_Sconti(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
    Try
      Dim StyleText As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)

      Dim RowP As Siberix.Report.Table.IRow
      Dim CellP As Table.ICell
      Dim Text As Siberix.Report.Text.IText

      'Corpo del documento
      RowP = Table.AddRow

      '------------------------------------------------------------------
      'DESCRIZIONE-------------------------------------------------------
      CellP = RowP.AddCell
      CellP.Width = New RelativeWidth(50)
      CellP.Borders.Left = New Siberix.Report.Border(Pens.Black)
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Paddings.Right = 3
      CellP.Paddings.Left = 10
      CellP.Alignment.Vertical = Alignment.Middle
      Text = CellP.AddText
      Text.Alignment.Horizontal = Alignment.Near
      Text.Style = StyleText
      Dim stringRow As String = ""
      Dim stringToCalc As String = ""
      Dim stringChecker As String = ""
      If Language.ContainsKey("sconto") Then
        stringToCalc = Language.Item("sconto")
      Else
        stringToCalc = "sconto"
      End If
      stringToCalc &= " "
      ' stringChecker keeps the bare prefix, so ", " goes before a value only once something has
      ' been appended. With Sconto1 0, Sconto2 10 and Sconto3 5 at 2 places, the text is "sconto
      ' 10.00, 5.00", with separators following the current culture.
      stringChecker = stringToCalc
      If RigaFattura.Sconto1 <> Decimal.Zero Then stringToCalc &= RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti)
      If RigaFattura.Sconto2 <> Decimal.Zero Then stringToCalc &= If(stringToCalc = stringChecker, "", ", ") & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti)
      If RigaFattura.Sconto3 <> Decimal.Zero Then stringToCalc &= If(stringToCalc = stringChecker, "", ", ") & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti)
      If RigaFattura.Sconto4 <> Decimal.Zero Then stringToCalc &= If(stringToCalc = stringChecker, "", ", ") & RigaFattura.Sconto4.ToString("N" & NumeroDecimaliSconti)
      If RigaFattura.Sconto5 <> Decimal.Zero Then stringToCalc &= If(stringToCalc = stringChecker, "", ", ") & RigaFattura.Sconto5.ToString("N" & NumeroDecimaliSconti)
      If RigaFattura.Sconto6 <> Decimal.Zero Then stringToCalc &= If(stringToCalc = stringChecker, "", ", ") & RigaFattura.Sconto6.ToString("N" & NumeroDecimaliSconti)
      If RigaFattura.Sconto7 <> Decimal.Zero Then stringToCalc &= If(stringToCalc = stringChecker, "", ", ") & RigaFattura.Sconto7.ToString("N" & NumeroDecimaliSconti)
      If RigaFattura.Sconto8 <> Decimal.Zero Then stringToCalc &= If(stringToCalc = stringChecker, "", ", ") & RigaFattura.Sconto8.ToString("N" & NumeroDecimaliSconti)
      If RigaFattura.Sconto9 <> Decimal.Zero Then stringToCalc &= If(stringToCalc = stringChecker, "", ", ") & RigaFattura.Sconto9.ToString("N" & NumeroDecimaliSconti)

      ' Comparing the trimmed strings detects that nothing was appended, which leaves stringRow
      ' empty.
      If stringToCalc.Trim <> stringChecker.Trim Then stringRow &= stringToCalc
      Text.AddContent(stringRow)

      '------------------------------------------------------------------
      'UNITA DI MISURA---------------------------------------------------
      CellP = RowP.AddCell
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)

      '------------------------------------------------------------------
      'QUANTITA----------------------------------------------------------
      CellP = RowP.AddCell
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)

      '------------------------------------------------------------------
      'PREZZO UNITARIO---------------------------------------------------
      CellP = RowP.AddCell
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)

      'SCONTI TESTATA
      '------------------------------------------------------------------
      'PREZZO UNITARIO SCONTATO-----------------------------------------
      CellP = RowP.AddCell
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)

      '------------------------------------------------------------------
      'IMPONIBILE--------------------------------------------------------
      CellP = RowP.AddCell
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(6)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Adds one note row kept on a single page by KeepSolid, with the text in the first cell and five
  ''' bordered empty cells. PrimaNota is passed by reference: when True, the row gets 10 points of
  ''' top padding and the flag is cleared for the caller, so only the first note of a group is
  ''' spaced. Order-reference notes use italic 8-point type, the others italic 7-point.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_Nota(ByRef Table As Siberix.Report.Table.ITable, ByVal TestoNota As String,
                                          ByRef PrimaNota As Boolean, ByVal TipoNota As FunzioniCommenti.TipoNota)
    Try
      Dim StyleTextSmall As New Siberix.Report.Text.Style(New Font("Arial", 7, FontStyle.Italic), Brushes.Black)
      Dim StyleTextBoldSmall As New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Italic), Brushes.Black)

      'Tabella e righello per contenere le note e separarle dal resto del contenuto
      Dim RowP As Siberix.Report.Table.IRow
      Dim CellP As Table.ICell
      Dim Text As Siberix.Report.Text.IText

      RowP = Table.AddRow
      RowP.KeepSolid = True
      CellP = RowP.AddCell
      CellP.Width = New RelativeWidth(50)
      CellP.Borders.Left = New Siberix.Report.Border(Pens.Black)
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      If PrimaNota Then
        CellP.Paddings.Top = 10
        CellP.Paddings.Bottom = 3
        PrimaNota = False
      Else
        CellP.Paddings.Vertical = 3
      End If
      CellP.Paddings.Horizontal = 6
      CellP.Alignment.Vertical = Alignment.Middle
      Text = CellP.AddText
      Text.Alignment.Horizontal = Alignment.Near
      If TipoNota = FunzioniCommenti.TipoNota.Riferimento_ordine Then
        Text.Style = StyleTextBoldSmall
      Else
        Text.Style = StyleTextSmall
      End If
      Text.AddContent(TestoNota)

      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 3
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 3
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 3
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 3
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(11)
      CellP = RowP.AddCell
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Paddings.Vertical = 3
      CellP.Width = New RelativeWidth(6)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

#Region "Divider"

  ''' <summary>
  ''' Fills the lines table's Divider part, with Inner set, instead of adding a row. It holds one
  ''' centred 8-point text under a black top rule: the report_divider translation, not uppercased,
  ''' or the key itself.
  ''' </summary>
  Private Sub PDF_Body_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)
    Try
      Dim StyleText As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)

      Dim DividerF As Siberix.Report.Table.IDivider
      Dim Cell As Table.ICell

      Dim TableP As Siberix.Report.Table.ITable
      Dim RowP As Table.IRow
      Dim CellP As Table.ICell
      Dim TextP As Siberix.Report.Text.IText
      DividerF = TablePrincipale.Divider
      DividerF.Inner = True
      Cell = DividerF.AddCell
      TableP = Cell.AddTable
      TableP.Spacings.All = 0
      TableP.Paddings.All = 0

      RowP = TableP.AddRow
      CellP = RowP.AddCell()
      CellP.Borders.Top = New Siberix.Report.Border(Pens.Black)
      CellP.Alignment.Vertical = Alignment.Middle
      TextP = CellP.AddText
      TextP.Style = StyleText
      TextP.Alignment = Siberix.Report.TextAlignment.Center
      Dim stringToPrint As String = ""
      If Language.ContainsKey("report_divider") Then
        stringToPrint = Language.Item("report_divider")
      Else
        stringToPrint = "report_divider"
      End If
      TextP.AddContent(stringToPrint)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

#Region "Footer"

  ''' <summary>
  ''' Wrapper that adds only the totals box. TotaleValMerce must already hold the sum from the line
  ''' pass.
  ''' </summary>
  Private Sub PDF_Body_Footer(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable,
                              ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita,
                              ByVal ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi,
                              ByRef TotaleOmaggi As Decimal, ByRef TotaleValMerce As Decimal)
    Try
      'Totali
      PDF_Body_Footer_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario, TotaleOmaggi, TotaleValMerce)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Adds a fully bordered, full-width cell with four stacked rows: VAT breakdown headings with due
  ''' dates and optional withholding, their values, then the summary headings and their figures. The
  ''' summary shows net goods, taxable total, payment discount, net taxable, VAT total and invoice
  ''' total. Figures come from the VAT lines read here, the invoice header, and TotaleValMerce from
  ''' the line pass.
  ''' </summary>
  Private Sub PDF_Body_Footer_TotaleFattura(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable,
                                            ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita,
                                            ByVal ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi,
                                            ByRef TotaleOmaggi As Decimal, ByRef TotaleValMerce As Decimal)
    Try
      'Objects Stile
      Dim StyleSmallBold As New Siberix.Report.Text.Style(New Font("Arial", 10, FontStyle.Bold), Brushes.Black)
      Dim StyleSmall As New Siberix.Report.Text.Style(New Font("Arial", 10), Brushes.Black)
      Dim StyleSmallBoldI As New Siberix.Report.Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
      Dim StyleSmallI As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
      Dim StyleSmallBoldSS As New Siberix.Report.Text.Style(New Font("Arial", 6, FontStyle.Bold), Brushes.Black)
      Dim StyleSmallSS As New Siberix.Report.Text.Style(New Font("Arial", 6), Brushes.Black)

      'Totali fattura
      Dim Row As Siberix.Report.Table.IRow
      Dim Cell As Table.ICell
      Dim TableP As Siberix.Report.Table.ITable
      Dim RowP As Table.IRow
      Dim CellP As Table.ICell
      Dim TextP As Siberix.Report.Text.IText

      ' One row with a single cell bordered on all sides contains the totals table TableP.
      Row = Table.AddRow
      Cell = Row.AddCell
      Cell.Width = New RelativeWidth(100)

      Cell.Borders.Top = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)

      Cell.Alignment.Vertical = Alignment.Top
      TableP = Cell.AddTable

      RowP = TableP.AddRow

      'Aliquote iva esenzione
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 1
      CellP.Width = New RelativeWidth(25)
      TextP = CellP.AddText
      TextP.Style = StyleSmallBoldSS
      Dim stringToCalc As String = ""
      If Language.ContainsKey("aliquoteivaesenzione") Then
        stringToCalc = Language.Item("aliquoteivaesenzione").ToUpper
      Else
        stringToCalc = "aliquoteivaesenzione"
      End If
      TextP.AddContent(stringToCalc)

      'Imponibile
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 1
      CellP.Width = New RelativeWidth(15)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Far
      TextP.Style = StyleSmallBoldSS
      If Language.ContainsKey("imponibile") Then
        stringToCalc = Language.Item("imponibile").ToUpper
      Else
        stringToCalc = "imponibile"
      End If
      TextP.AddContent(stringToCalc)

      'Totale Imposta
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 1
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(15)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Far
      TextP.Style = StyleSmallBoldSS
      If Language.ContainsKey("importoiva") Then
        stringToCalc = Language.Item("importoiva").ToUpper
      Else
        stringToCalc = "importoiva"
      End If
      TextP.AddContent(stringToCalc)

      'Scadenze
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 1
      ' Widths depend on the withholding. With a non-zero TotRitenuta the due-date column is 25
      ' and a 20-wide withholding column follows; otherwise the due dates take 45. Either way the
      ' row sums to 100 (25 + 15 + 15 + 25 + 20, or 25 + 15 + 15 + 45). The value row repeats the
      ' same choice so the columns line up.
      If TestataFattura.TotRitenuta <> Decimal.Zero Then
        CellP.Width = New RelativeWidth(25)
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Else
        CellP.Width = New RelativeWidth(45)
      End If

      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Near
      TextP.Alignment.Vertical = Alignment.Top
      TextP.Style = StyleSmallBoldSS

      If Language.ContainsKey("scadenze") Then
        stringToCalc = Language.Item("scadenze").ToUpper
      Else
        stringToCalc = "scadenze"
      End If
      TextP.AddContent(stringToCalc)

      If TestataFattura.TotRitenuta <> Decimal.Zero Then
        CellP = RowP.AddCell
        CellP.Paddings.Vertical = 1
        CellP.Paddings.Horizontal = 1
        CellP.Width = New RelativeWidth(20)
        TextP = CellP.AddText
        TextP.Alignment.Horizontal = Alignment.Near
        TextP.Alignment.Vertical = Alignment.Top
        TextP.Style = StyleSmallBoldSS
        If Language.ContainsKey("totritenute") Then
          stringToCalc = Language.Item("totritenute").ToUpper
        Else
          stringToCalc = "totritenute"
        End If
        TextP.AddContent(stringToCalc)
      End If

      RowP = TableP.AddRow

      Dim ListaCategorie = New ArrayList
      'Aliquote iva esenzione
      Dim FunzAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
      Dim ObjAssoggettamentoFiscale As PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale
      Dim TotaleValoreEsenzione As Decimal = 0
      Dim ImportoTotaleImposta As Decimal = 0
      ' VAT lines of the invoice feed all three breakdown columns.
      Dim righeImposte As ArrayList = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBData, TestataFattura.Chiave)

      ' When no VAT lines exist, the invoice header is updated through
      ' AggiornaTestataFatturaVendita and the list is read again. A failed update or a still-empty
      ' list throws, which drops the whole totals box. The header object passed in is not
      ' reloaded, so the amounts printed from it are those read before the update.
      If righeImposte Is Nothing OrElse righeImposte.Count <= 0 Then
        If Not FunzioniFattureVendita.AggiornaTestataFatturaVendita(TestataFattura.Chiave, True) Then _
          Throw New Exception("er_AggiornaTestataFatturaVendita_" & TestataFattura.Chiave)
        righeImposte = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBData, TestataFattura.Chiave)
        If righeImposte Is Nothing OrElse righeImposte.Count <= 0 Then _
          Throw New Exception("er_RecuperaListaCoGeImposteFat_" & TestataFattura.Chiave)
      End If

      'Righe iva esenzione
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 3
      CellP.Width = New RelativeWidth(25)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Near
      TextP.Style = StyleSmallI
      stringToCalc = ""
      ' The three value columns walk the same list and skip lines with a blank VAT code, joining
      ' entries with <br> for rich text, so entry n of each column belongs to the same VAT code.
      ' This first column shows "code - description", or "code - extra description" with the main
      ' description on the next line when an extra one exists. An unknown code throws.
      If Not righeImposte Is Nothing Then
        For Each RigaImposta As PWKernel.FunzioniFattureVendita.CoGeImposteFat In righeImposte
          If (RigaImposta.CodIva & "").Trim <> "" Then
            ' (stringToCalc & " ").Trim is blank only before the first entry, so <br> goes between
            ' entries and never before the first.
            If (stringToCalc & " ").Trim <> "" Then stringToCalc &= "<br>"
            ObjAssoggettamentoFiscale = FunzAnagrafiche.RecuperaAssoggettamentoFiscale(DBData, RigaImposta.CodIva)
            If (ObjAssoggettamentoFiscale.Codice & "").Trim = "" Then _
              Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & RigaImposta.CodIva)
            If (ObjAssoggettamentoFiscale.DescrizioneAggiuntiva & "").Trim <> "" Then
              stringToCalc &= RigaImposta.CodIva & " - " & ObjAssoggettamentoFiscale.DescrizioneAggiuntiva & "<br>" & ObjAssoggettamentoFiscale.Descrizione
            Else
              stringToCalc &= RigaImposta.CodIva & " - " & ObjAssoggettamentoFiscale.Descrizione
            End If
            If ObjAssoggettamentoFiscale.Esenzione <> "" Then _
              TotaleValoreEsenzione += RigaImposta.Importo
          End If
        Next
      End If
      TextP.AddRichContent(stringToCalc)

      'Righe iva imponibile
      Dim TotaleimpIVA As Decimal = 0
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 3
      CellP.Width = New RelativeWidth(15)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Far
      TextP.Style = StyleSmallI
      stringToCalc = ""
      If Not righeImposte Is Nothing Then
        For Each RigaImposta As PWKernel.FunzioniFattureVendita.CoGeImposteFat In righeImposte
          If (RigaImposta.CodIva & "").Trim <> "" Then
            If (stringToCalc & " ").Trim <> "" Then stringToCalc &= "<br>"
            stringToCalc &= RigaImposta.Importo.ToString("N2")
          End If
        Next
      End If
      ' Taxable amount per VAT code, formatted N2.
      TextP.AddRichContent(stringToCalc)

      'Righe iva importo
      Dim TotImposta As Decimal = 0
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 3
      CellP.Width = New RelativeWidth(15)
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Far
      stringToCalc = ""

      If Not righeImposte Is Nothing Then
        For Each RigaImposta As PWKernel.FunzioniFattureVendita.CoGeImposteFat In righeImposte
          If (RigaImposta.CodIva & "").Trim <> "" Then
            If (stringToCalc & " ").Trim <> "" Then stringToCalc &= "<br>"
            TextP.Style = StyleSmallI
            TotImposta += RigaImposta.Imposta
            stringToCalc &= RigaImposta.Imposta.ToString("N2")
          End If
        Next
      End If
      ' Tax amount per VAT code. Its style is assigned inside the loop, so it is set only when at
      ' least one line has a VAT code.
      TextP.AddRichContent(stringToCalc)

      'Scadenze
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 3
      If TestataFattura.TotRitenuta <> Decimal.Zero Then
        CellP.Width = New RelativeWidth(25)
        CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      Else
        CellP.Width = New RelativeWidth(45)
      End If
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Near
      ' The due dates fill this cell through the helper, which nests its own table in it.
      PDF_Body_Footer_TotaleFattura_scadenze(DBData, TestataFattura, CellP, Intestatario)

      'ritenuta
      If TestataFattura.TotRitenuta <> Decimal.Zero Then
        CellP = RowP.AddCell
        CellP.Paddings.Vertical = 1
        CellP.Paddings.Horizontal = 3
        CellP.Width = New RelativeWidth(20)
        TextP = CellP.AddText
        TextP.Alignment.Horizontal = Alignment.Far
        TextP.Style = StyleSmallI

        ' Withholding total from the header, N2, in the 20-wide column that exists only when it is
        ' non-zero.
        TextP.AddContent(TestataFattura.TotRitenuta.ToString("N2"))
      End If

      RowP = TableP.AddRow
      'Nettoi mrci
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 1
      ' Summary widths are 17, 17, 12, 17, 17 and 20, summing to 100. The figures row below uses
      ' the same widths, and the top borders close off the breakdown above.
      CellP.Width = New RelativeWidth(17)
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Borders.Top = New Siberix.Report.Border(Pens.Black)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Near
      TextP.Style = StyleSmallBoldSS
      If Language.ContainsKey("nettomerci") Then
        stringToCalc = Language.Item("nettomerci").ToUpper
      Else
        stringToCalc = "nettomerci"
      End If
      TextP.AddContent(stringToCalc)

      'Totale importo
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 1
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Borders.Top = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(17)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Near
      TextP.Style = StyleSmallBoldSS
      If Language.ContainsKey("totimponibile") Then
        stringToCalc = Language.Item("totimponibile").ToUpper
      Else
        stringToCalc = "totimponibile"
      End If
      TextP.AddContent(stringToCalc)

      'Sconti di pagamento
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 1
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Borders.Top = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(12)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Near
      TextP.Style = StyleSmallI
      ' The payment-discount heading shows the lomb_sconto label (not uppercased; "%sconto" when
      ' missing) with the percentage, only when ScontoPagamento is positive. Its amount appears in
      ' the cell below under the same condition.
      If TestataFattura.ScontoPagamento > 0 Then
        If Language.ContainsKey("lomb_sconto") Then
          stringToCalc = Language.Item("lomb_sconto")
        Else
          stringToCalc = "%sconto"
        End If
        TextP.AddContent(stringToCalc & "   " & TestataFattura.ScontoPagamento.ToString("N" & NumeroDecimaliSconti))
      Else
        TextP.AddContent(" ")
      End If

      'Imponibile netto
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 1
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Borders.Top = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(17)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Near
      TextP.Style = StyleSmallBoldSS
      If Language.ContainsKey("imponibilenetto") Then
        stringToCalc = Language.Item("imponibilenetto").ToUpper
      Else
        stringToCalc = "imponibilenetto"
      End If
      TextP.AddContent(stringToCalc)

      'Importo iva
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 1
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Borders.Top = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(17)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Near
      TextP.Style = StyleSmallBoldSS
      If Language.ContainsKey("totaleiva") Then
        stringToCalc = Language.Item("totaleiva").ToUpper
      Else
        stringToCalc = "totaleiva"
      End If
      TextP.AddContent(stringToCalc)

      'Totale fattura
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 1
      CellP.Width = New RelativeWidth(20)
      CellP.Borders.Top = New Siberix.Report.Border(Pens.Black)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Near
      TextP.Style = StyleSmallBoldSS
      If Language.ContainsKey("totfattura") Then
        stringToCalc = Language.Item("totfattura").ToUpper
      Else
        stringToCalc = "totfattura"
      End If
      TextP.AddContent(stringToCalc)

      RowP = TableP.AddRow
      'Nettoi mrci
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 3
      CellP.Width = New RelativeWidth(17)
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Far
      TextP.Style = StyleSmallI
      ' Net goods is the TotaleValMerce sum from the line pass, not a header field, so it leaves
      ' out free lines and every line under a tax-inverting causale.
      TextP.AddContent(TotaleValMerce.ToString("N2"))

      'Totale importo
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 3
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(17)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Far
      TextP.Style = StyleSmallI
      ' The taxable total is the header's Totale, N2.
      TextP.AddContent(TestataFattura.Totale.ToString("N2"))

      'sconti di pagamento
      CellP = RowP.AddCell
      CellP.Width = New RelativeWidth(12)
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Alignment.Vertical = Alignment.Top
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Right = 3
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Far
      If TestataFattura.ScontoPagamento > 0 Then
        TextP.Style = StyleSmallI
        ' The payment discount amount is formatted with 2 decimals, like the net taxable amount
        ' beside it, and is shown only when the discount percentage is positive.
        TextP.AddContent("- " & TestataFattura.vaScontoPag.ToString("N2"))
      Else
        TextP.AddContent(" ")
      End If

      'Imponibile netto
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 3
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(17)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Far
      TextP.Style = StyleSmallI
      ' Net taxable = Totale - vaScontoPag. It is computed even when no discount percentage is
      ' shown; with no discount it equals Totale.
      TextP.AddContent((TestataFattura.Totale - TestataFattura.vaScontoPag).ToString("N2"))

      'Importo iva
      CellP = RowP.AddCell
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 3
      CellP.Borders.Right = New Siberix.Report.Border(Pens.Black)
      CellP.Width = New RelativeWidth(17)
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Far
      TextP.Style = StyleSmallI
      ' The VAT total is the header's TotaleImposte, not the sum of the breakdown column.
      TextP.AddContent(TestataFattura.TotaleImposte.ToString("N2"))

      'Totale fattura
      CellP = RowP.AddCell
      CellP.Width = New RelativeWidth(20)
      CellP.Paddings.Vertical = 1
      CellP.Paddings.Horizontal = 3
      CellP.Alignment.Vertical = Alignment.Top
      TextP = CellP.AddText
      TextP.Alignment.Horizontal = Alignment.Far
      TextP.Style = StyleSmallBold
      ' Invoice total = Totale + TotaleImposte - vaScontoPag - TotRitenuta, prefixed with the
      ' currency. For example 1000.00 + 220.00 - 20.00 - 0 prints the currency and 1,200.00 in the
      ' current culture's format. A key of zero or less prints a blank.
      If TestataFattura.Chiave > 0 Then
        TextP.AddContent(TestataFattura.Valuta & " " & Decimal.Parse((TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag - TestataFattura.TotRitenuta)).ToString("N2"))
      Else
        TextP.AddContent(" ")
      End If

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Prints due dates in a table nested in the given cell. Stored due dates are used when present,
  ''' each shown as amount then dd/MM/yyyy date. Otherwise CalcoloScadenze computes them from the
  ''' invoice date, payment terms, Totale minus TotaleAcconti, TotaleImposte and the holder's
  ''' financial attributes, each shown as date then instalment plus VAT.
  ''' </summary>
  Private Sub PDF_Body_Footer_TotaleFattura_scadenze(ByRef dbData As OdbcConnection, ByRef TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef CellPrincipale As Siberix.Report.Table.ICell, ByRef Intestatario As FunzioniElementi.AnagraficaElementi)
    Try
      Dim FunzioniModalitaPag As PWKernel.FunzioniModalitaPagamento
      Dim StyleSmall As New Siberix.Report.Text.Style(New Font("Arial", 10), Brushes.Black)

      Dim TableInterna As Siberix.Report.Table.ITable
      Dim Row As Siberix.Report.Table.IRow
      Dim Cell As Siberix.Report.Table.ICell
      Dim Text As Siberix.Report.Text.IText

      ' The inner table has one row. Each block of three due dates becomes a further cell of that
      ' row, so a long list extends sideways rather than downward.
      TableInterna = CellPrincipale.AddTable()
      Row = TableInterna.AddRow()
      Cell = Row.AddCell()
      Cell.Width = New RelativeWidth(100)
      Text = Nothing

      Dim ScadenzeDaStampare As String = ""
      FunzioniModalitaPag = New PWKernel.FunzioniModalitaPagamento(Login)
      ' Grouping trace: the counter starts at 1 and the first entry is appended with no break.
      ' Entries two and three each add a line break and raise the counter to 3. The fourth finds
      ' 3, flushes the text into the current cell at width 50, opens a new 50-wide cell and
      ' restarts at 1. Five due dates give one cell of three lines and one of two.
      Dim numeroScadenzaInStampa As Integer = 1
      ' A header key of zero or less leaves the cell empty.
      If TestataFattura.Chiave > 0 Then
        Dim ArrSF As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(dbData, TestataFattura.Chiave)
        ' Stored due dates take precedence; the computed ones are used only when the invoice has
        ' none.
        If Not ArrSF Is Nothing AndAlso ArrSF.Count > 0 Then
          Text = Cell.AddText
          Text.Alignment.Horizontal = Alignment.Near
          Text.Style = StyleSmall
          For Each ValScad As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita In ArrSF
            If ScadenzeDaStampare <> "" AndAlso numeroScadenzaInStampa < 3 Then
              ScadenzeDaStampare &= Environment.NewLine
              numeroScadenzaInStampa += 1
            ElseIf ScadenzeDaStampare <> "" AndAlso numeroScadenzaInStampa >= 3 Then
              Cell.Width = New RelativeWidth(50)
              Text.AddRichContent(ScadenzeDaStampare)
              Cell = Row.AddCell()
              Cell.Width = New RelativeWidth(50)
              Text = Cell.AddText
              Text.Style = StyleSmall
              ScadenzeDaStampare = ""
              numeroScadenzaInStampa = 1
            End If
            ' Negate shows negative stored amounts as positive values.
            If ValScad.Importo < 0 Then
              ScadenzeDaStampare &= Decimal.Negate(ValScad.Importo).ToString("N") & "   " & Date.ParseExact(ValScad.DataScadenza, "yyyyMMdd",
                                                                                                               New DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
              ScadenzeDaStampare &= ValScad.Importo.ToString("N") & "   " & Date.ParseExact(ValScad.DataScadenza, "yyyyMMdd",
                                                                                             New DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
          Next
          ' The last block, which may hold fewer than three entries, is written here with
          ' AddContent; full blocks were written earlier with AddRichContent.
          Text.AddContent(ScadenzeDaStampare)
        Else
          ' Computed due dates use the total net of advances and the full tax amount. The trailing
          ' 0 is passed as is.
          Dim ArrScadenze As ArrayList = FunzioniModalitaPag.CalcoloScadenze(TestataFattura.DataFattura,
                                                                           TestataFattura.ModalitaPagamento,
                                                                           (TestataFattura.Totale - TestataFattura.TotaleAcconti),
                                                                           TestataFattura.TotaleImposte,
                                                                           Intestatario.AttributiFinanziari, 0)

          ' When the computation also yields nothing, the cell stays empty.
          If Not ArrScadenze Is Nothing AndAlso ArrScadenze.Count > 0 Then
            Text = Cell.AddText
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StyleSmall

            For Each ValScad As PWKernel.FunzioniModalitaPagamento.Scadenza In ArrScadenze
              If ScadenzeDaStampare <> "" AndAlso numeroScadenzaInStampa < 3 Then
                ScadenzeDaStampare &= Environment.NewLine
                numeroScadenzaInStampa += 1
              ElseIf ScadenzeDaStampare <> "" AndAlso numeroScadenzaInStampa >= 3 Then
                Cell.Width = New RelativeWidth(50)
                Text.AddRichContent(ScadenzeDaStampare)
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(50)
                Text = Cell.AddText
                Text.Style = StyleSmall
                ScadenzeDaStampare = ""
                numeroScadenzaInStampa = 1
              End If
              ' Each computed instalment prints its date first, then ValoreRata + ValoreIva
              ' formatted N, the reverse of the stored-date layout.
              ScadenzeDaStampare &= Date.ParseExact(ValScad.DataScadenza, "yyyyMMdd",
                                                    New DateTimeFormatInfo).ToString("dd/MM/yyyy") &
                                    "   " & (ValScad.ValoreRata + ValScad.ValoreIva).ToString("N")
            Next
            Text.AddContent(ScadenzeDaStampare)
          End If
        End If
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

#End Region

#End Region

#End Region

#End Region
End Class
