' Builds the PDF of one sales invoice with the Siberix report library from ODBC data and returns
' the published file's path in encrypted form. GeneraStampa opens the company and system
' connections, loads the invoice head and its holder, picks the label dictionary from the holder's
' nation and hands a fresh Report to PDF. PDF lays out one A4 section: shared header, repeating
' page footer, then a body table that the header, rows and totals builders fill in that order.
' Builders that print captions read the Language field, so GeneraStampa must load it before any
' layout method runs. Rows in the body keep the column widths 50, 5, 10, 10, 10, 10, 5 of the rows
' header, and item rows split the first 50 into 23 and 27, so every vertical rule lines up. Four
' builders log and rethrow, which aborts the print; most log and carry on, which leaves a partly
' built area that is still published.
Imports System.Data.Odbc
Imports Siberix
Imports Siberix.Report
Imports System.Globalization

''' <summary>
''' Holds the login and the helper objects that every builder uses. The Language field is reloaded
''' on each GeneraStampa call, so one instance can print several invoices in turn.
''' </summary>
Public Class GALDANEX_FatturaVendita

#Region "Dichiarazioni"

  ''' <summary>
  ''' Login context passed to every helper and kernel object. DBAziendaString and DBString give the
  ''' two connection strings, and Utente tags every logged exception.
  ''' </summary>
  Dim Login As TelnoVan.TelnoVan.StrutturaLogin
  ''' <summary>
  ''' Helper built from Login in the constructor. It supplies dictionaries, output paths,
  ''' code-to-description lookups (GetCodeValue), date checks (IsDate), encryption of the result
  ''' path and error logging.
  ''' </summary>
  Dim Utility As TelnoVan.TelnoVan
  ''' <summary>
  ''' Label dictionary for the current print, set by GeneraStampa from the holder's nation. Every
  ''' caption lookup checks ContainsKey first and falls back to an Italian literal, so a missing key
  ''' never throws; it only changes the printed language of that one caption.
  ''' </summary>
  Dim Language As Dictionary(Of String, String)
  ''' <summary>
  ''' Dictionary location passed to Utility.GetDictionary together with the language code and the
  ''' "application" section.
  ''' </summary>
  Dim IndirizzoDictionary As String

#Region "Funzioni"
  ''' <summary>
  ''' Kernel helpers bound to Login, created once in the constructor and reused by every print and
  ''' every builder; they are never rebuilt per invoice.
  ''' </summary>
  Dim FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
  Dim FunzioniElementi As PWKernel.FunzioniElementi
  Dim FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
#End Region

#End Region

#Region "Enumerate"

#End Region

#Region "Metodi Pubblici"

  ''' <summary>
  ''' Only stores the inputs and builds the helpers. No connection is opened and no dictionary is
  ''' loaded until GeneraStampa runs.
  ''' </summary>
  Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
    Login = LoginValue
    Utility = New TelnoVan.TelnoVan(Login)
    IndirizzoDictionary = IndirizzoDictionaryValue

    FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
    FunzioniElementi = New PWKernel.FunzioniElementi(Login)
    FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

  End Sub

  ''' <summary>
  ''' Produces the PDF for the invoice whose key is ChiaveFattura and returns Utility.CryptData of
  ''' its path. If any step throws, the exception is logged and an empty string is returned, so
  ''' callers must treat "" as failure. StampaImballi is passed down to the row builder, which then
  ''' prints packing rows under each non-text line.
  ''' </summary>
  Public Function GeneraStampa(ByVal ChiaveFattura As Integer, ByVal StampaImballi As Boolean) As String

    ' Starts empty so that every failure path returns "" without an extra assignment.
    Dim ReportCreated As String = ""

    ' Both connections are created outside the Try so that the Finally block can read their State
    ' even when Open throws.
    Dim DBAzienda As New OdbcConnection
    Dim DBSys As New OdbcConnection
    Try
      'Apertura database
      DBAzienda.ConnectionString = Login.DBAziendaString
      DBAzienda.Open()

      ' The system database is used only by the shared report header in PDF; every other lookup
      ' goes through the company connection.
      DBSys.ConnectionString = Login.DBString
      DBSys.Open()

      ' Every later part of the print derives from this head record: holder, causale, lines,
      ' notes, totals and due dates.
      Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = _
          FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBAzienda, ChiaveFattura)

      ' A key of 0 or less means the head was not found. Throwing here jumps to the Catch, so the
      ' method logs and returns "" before any file is written.
      If TestataFattura.Chiave <= 0 Then
        Throw New Exception("er_RecuperaTestataFatturaVendita")
      End If

      ' The holder loaded here drives the dictionary language, the VAT number and tax code in the
      ' header, the shipping-address fallback, the weight format, the customs-tariff rows and the
      ' conformity notice in the footer.
      Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.LeggiIndirizzoSpedizione, False, False, False, False, False)
      ' Nation 0 and nation code 82 both load the "it" dictionary, and any other nation loads
      ' "en". Example: Nazione 0 gives "it", Nazione 82 gives "it", Nazione 5 gives "en".
      If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
        Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
      Else
        Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
      End If

      ' The name uses the raw invoice number and the yyyyMMdd integer date. For example, number 15
      ' gives "FTV_15_" followed by the eight-digit date and ".pdf", so printing the same invoice
      ' again targets the same path.
      Dim NomeFileGenerico As String = "FTV_" & TestataFattura.NumeroFattura & "_" & TestataFattura.DataFattura & ".pdf"
      ' The folder from CreatePath is joined to the file name by plain string concatenation.
      Dim PathFileGenerico As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & NomeFileGenerico

      ' A fresh Report is created for each call, and PDF adds exactly one section to it.
      Dim Report As New Report

      'PDF
      PDF(DBAzienda, DBSys, Report, TestataFattura, StampaImballi, Intestatario)

      ' Publishing runs only if PDF returns normally. PDF rethrows the failures of its own steps,
      ' and those skip straight to the Catch.
      Report.Publish(PathFileGenerico, FileFormat.Pdf)

      ' On success the connections are closed here. The Finally block checks State before closing,
      ' so nothing is closed twice.
      DBAzienda.Close()
      DBSys.Close()

      ' The caller receives the encrypted path, not the plain one.
      ReportCreated = Utility.CryptData(PathFileGenerico)

    Catch ex As Exception
      ' The exception is logged with the user and not rethrown, so the empty return value is the
      ' caller's only sign of failure.
      Utility.LogRecord(ex, Login.Utente)

      ReportCreated = ""
    Finally
      ' Closes any connection left open by a failure between Open and the normal Close calls,
      ' including the case where only DBAzienda was opened.
      If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
      If DBSys.State <> ConnectionState.Closed Then DBSys.Close()

    End Try

    Return ReportCreated

  End Function

#End Region

#Region "Metodi Privati"

#Region "PDF"

  ''' <summary>
  ''' Lays out the single A4 portrait section. The shared header is drawn first, then the repeating
  ''' footer, then a container named "ContainerDati" that PDF_Body fills with the whole invoice.
  ''' Exceptions are logged and rethrown, so GeneraStampa skips publishing.
  ''' </summary>
  Private Sub PDF(ByRef DBData As OdbcConnection, _
                  ByRef DBSys As OdbcConnection, _
                  ByRef Report As Siberix.Report.Report, _
                  ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                  ByVal StampaImballi As Boolean, _
                  ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)


    Try

      ' Only one section is added per print, and its page size and orientation are fixed to A4
      ' portrait.
      Dim Section As Siberix.Report.Section.ISection = Report.AddSection
      Section.PageSize = Siberix.Report.PageSizes.A4
      Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

      ' A kernel report helper, created per print from the same Login, draws the company header
      ' into the section from the system connection.
      Dim PWReport As New PWKernel.Report(Login)
      PWReport.GALDANEX_Header_V(Section, DBSys)


      ' The footer is built from the head and the holder so that it can decide whether to add the
      ' conformity notice.
      PDF_Footer(Section, TestataFattura, Intestatario)

      ' All body content goes into this one container and the table that PDF_Body creates inside
      ' it.
      Dim ContainerDati As IContainer = Section.AddContainer("ContainerDati")

      PDF_Body(DBData, ContainerDati, TestataFattura, StampaImballi, Intestatario)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Throw

    End Try

  End Sub

  ''' <summary>
  ''' Adds a repeating footer, 20 high, holding a table 575 wide under a light gray rule, and sets
  ''' the section's page numbering. Errors are logged and not rethrown, so a failure here still lets
  ''' the body be built and the file be published.
  ''' </summary>
  Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, _
                         ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                         ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
    Try

      Dim StyleStandard As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)

      Dim Footer As Section.IFooter = Section.AddFooter
      Footer.Repeat = True
      Footer.Height = 20

      Dim TableFooter As Table.ITable = Footer.AddTable(10, 0)
      TableFooter.Width = New FixedWidth(575)

      TableFooter.Borders.Top = New Siberix.Report.Border(Graphics.Pens.LightGray)

      ' The notice row is added only when the holder's nation is 82 and DataFattura, compared as a
      ' yyyyMMdd integer, is at or after the literal threshold. Otherwise the footer table gets no
      ' rows. Unlike the dictionary choice, nation 0 does not qualify here.
      If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
        Dim RowFooter As Table.IRow = TableFooter.AddRow

        Dim CellFooter As Table.ICell = RowFooter.AddCell
        CellFooter.Width = New RelativeWidth(80)

        Dim TextFooter As Text.IText
        TextFooter = CellFooter.AddText
        TextFooter.Alignment.Horizontal = Alignment.Left
        TextFooter.Alignment.Vertical = Alignment.Bottom
        TextFooter.Style = StyleStandard
        TextFooter.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
      End If

      'Numerazione automatica 
      Dim Num As New Section.PageNumbering
      ' The library fills the two placeholders when numbering pages. The template is fixed Italian
      ' and is not read from Language.
      Num.Template = "Pagina {0} di {1}"
      Num.Style = StyleStandard
      Num.OffsetY = 9
      Num.Continue = False
      Num.SkipFirst = False
      Section.PageNumbering = Num

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)

    End Try
  End Sub

  ''' <summary>
  ''' Builds an outer full-width table with a single cell, and inside it TableContainer, which
  ''' receives in order the repeating document header, the rows table and the totals row. The
  ''' causale is loaded once here and shared by the header, which uses it for the title and the
  ''' number captions, and by the rows, which use it for line amounts. Errors are logged and
  ''' rethrown.
  ''' </summary>
  Private Sub PDF_Body(ByRef DBData As OdbcConnection, _
                       ByVal Container As Siberix.Report.IContainer, _
                       ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                       ByVal StampaImballi As Boolean, _
                       ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

    Try

      Dim ListaImponibili As New Hashtable

      Dim TablePrincipale As Table.ITable = Container.AddTable
      ' Spacing of 20 on the top, right and left and 5 at the bottom surrounds the whole body.
      TablePrincipale.Width = New RelativeWidth(100)
      TablePrincipale.Spacings.Top = 20
      TablePrincipale.Spacings.Right = 20
      TablePrincipale.Spacings.Left = 20
      TablePrincipale.Spacings.Bottom = 5

      Dim rowPrincipale As Table.IRow = TablePrincipale.AddRow
      Dim cellPrincipale As Table.ICell = rowPrincipale.AddCell

      Dim TableContainer As Table.ITable = cellPrincipale.AddTable
      ' TableContainer, nested with zero spacing, is the table that the three body builders append
      ' to, so their order of calls fixes the order on the page.
      TableContainer.Spacings.All = 0

      Dim ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)
      ' A blank or missing causale code means the lookup failed. The exception carries the causale
      ' code and is rethrown, aborting the print before any header or row is drawn.
      If If(ObjCausale.Codice, "").Trim = "" Then
        Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)
      End If

      'Intestazione documento
      PDF_Body_Intestazione(DBData, TableContainer, TestataFattura, Intestatario, ObjCausale)

      'Righe documento
      PDF_Body_RigheDoc(DBData, TableContainer, TestataFattura, ListaImponibili, Intestatario, StampaImballi, ObjCausale)

      'Footer documento
      PDF_Body_Footer(DBData, TableContainer, TestataFattura, ListaImponibili, Intestatario)



    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Throw

    End Try
  End Sub

#Region "PDF BODY INTESTAZIONE"

  ''' <summary>
  ''' Fills the header of the container table, which is marked Repeat. The left 40% holds the
  ''' document title and the right 60% holds the billing and shipping boxes. Below them a second
  ''' table gives the number, date, customer code, causale, VAT number and tax code, then payment,
  ''' delivery and shipping method and the two weights. Errors are logged and swallowed, so a
  ''' failure leaves a partial header without stopping the print.
  ''' </summary>
  Private Sub PDF_Body_Intestazione(ByRef DBData As OdbcConnection, _
                                    ByRef TablePrincipale As Table.ITable, _
                                    ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                                    ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, _
                                    ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita _
                                    )
    Try

      ' StyleHead (11 bold) is used for the title, StyleHead5 (size 5) for every small caption,
      ' StyleHead3 (8 bold) for number and date, and StyleHead4 (8 regular) for the other values.
      Dim StyleHead As New Text.Style(New Graphics.Font("Arial", 11, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
      Dim StyleHead2 As New Text.Style(New Graphics.Font("Arial", 9, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
      Dim StyleHead3 As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
      Dim StyleHead4 As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
      Dim StyleHead5 As New Text.Style(New Graphics.Font("Arial", 5), Graphics.Brushes.Black)

      Dim Header As Table.IHeader = TablePrincipale.Header
      ' Repeat is set on the container's header, so the title and address boxes belong to the
      ' header rather than to the body rows.
      Header.Repeat = True

      'TABELLA INTESTAZIONE
      Dim CellaIntestazione As Table.ICell = Header.AddCell

      Dim TableIntestazione As Table.ITable = CellaIntestazione.AddTable
      TableIntestazione.Spacings.Top = 10

      Dim RowIntestazione As Table.IRow = TableIntestazione.AddRow

      'DESTINATARIO
      Dim CellDestinatario As Table.ICell = RowIntestazione.AddCell
      ' The title cell takes 40% of the row, and the address boxes added later to the same row
      ' take the other 60%.
      CellDestinatario.Width = New RelativeWidth(40)

      'TABELLA IDENTIFICATIVO + DESTINATARIO
      Dim TableIdDest As Table.ITable = CellDestinatario.AddTable

      Dim rowIdDest As Table.IRow = TableIdDest.AddRow
      Dim CellIdDest As Table.ICell = rowIdDest.AddCell

      CellIdDest.Width = New RelativeWidth(100)
      ' Top padding of 25 together with bottom alignment pushes the title down toward the level of
      ' the address boxes.
      CellIdDest.Paddings.Top = 25
      CellIdDest.Paddings.Left = 3

      Dim TextIdDest As Text.IText = CellIdDest.AddText
      TextIdDest.Alignment.Horizontal = Alignment.Left
      TextIdDest.Alignment.Vertical = Alignment.Bottom
      TextIdDest.Style = StyleHead

      ' The checks run in this order: causale code "D01" comes before a Nota-type causale, which
      ' comes before the PreFattura flag, which comes before the plain invoice title. For example,
      ' a "D01" document that is also flagged PreFattura still prints the debit-note title.
      If TestataFattura.Causale = "D01" Then
        If Language.ContainsKey("report_notadebito") Then
          TextIdDest.AddContent(Language("report_notadebito"))
        Else
          TextIdDest.AddContent("NOTA DEBITO")
        End If
      ElseIf ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.Nota Then
        If Language.ContainsKey("report_notaaccredito") Then
          TextIdDest.AddContent(Language("report_notaaccredito"))
        Else
          TextIdDest.AddContent("NOTA ACCREDITO")
        End If
      ElseIf TestataFattura.PreFattura Then
        If Language.ContainsKey("htpdoc_prefatturavendita") Then
          TextIdDest.AddContent(Language("htpdoc_prefatturavendita"))
        Else
          TextIdDest.AddContent("PREFATTURA VENDITA")
        End If
      Else
        If Language.ContainsKey("htpdoc_fatturavendita") Then
          TextIdDest.AddContent(Language("htpdoc_fatturavendita"))
        Else
          TextIdDest.AddContent("FATTURA VENDITA")
        End If
      End If

      'recupero anagrafica fatturazione
      Dim AnagraficaFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi = _
        FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.LeggiIndirizzoSpedizione, False, True, False, False, False)
      ' A blank code means the billing party was not found. The throw is caught by this method's
      ' own handler, so the rest of the header, including both address boxes and the document
      ' table, is skipped while the print goes on.
      If If(AnagraficaFatturazione.Codice, "").Trim = "" Then
        Throw New Exception("er_PrelevaAnagraficaElementi")
      End If

      'RECUPERO INDIRIZZO SPEDIZIONE
      Dim AnagraficaSpedizione As New PWKernel.FunzioniElementi.AnagraficaElementi
      ' Split on "," decides the case. A single reference such as "C1" is looked up, and if that
      ' lookup fails the billing party is used instead. Two or more references such as "C1,C2"
      ' skip the lookup, leaving AnagraficaSpedizione as a new, empty object. An empty string
      ' still splits into one part.
      If TestataFattura.RifClieSped.Split(",").Count = 1 Then
        AnagraficaSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.LeggiIndirizzoSpedizione, False, True, False, False, False)
        If If(AnagraficaSpedizione.Codice, "").Trim = "" Then
          AnagraficaSpedizione = AnagraficaFatturazione
        End If
      End If

      ' The variable is reused for the second cell of the same row, which takes the remaining 60%.
      CellDestinatario = RowIntestazione.AddCell
      CellDestinatario.Width = New RelativeWidth(60)

      Dim TableDestinazionje As Table.ITable = CellDestinatario.AddTable

      'Riga intestazioni indirizzi
      Dim RowRifInd As Table.IRow = TableDestinazionje.AddRow

      ' Each caption cell and the value cell below it share side borders, forming two framed boxes
      ' of 50% each; only the caption row carries the top border.
      Dim CellaRifIndFatt As Table.ICell = RowRifInd.AddCell
      CellaRifIndFatt.Paddings.Vertical = 2
      CellaRifIndFatt.Paddings.Horizontal = 3
      CellaRifIndFatt.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      CellaRifIndFatt.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellaRifIndFatt.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      CellaRifIndFatt.Width = New RelativeWidth(50)

      Dim TextRifIndfatt As Siberix.Report.Text.IText = CellaRifIndFatt.AddText
      TextRifIndfatt.Alignment.Horizontal = Siberix.Report.Alignment.Left
      TextRifIndfatt.Style = StyleHead5
      If Language.ContainsKey("htpdoc_indirizzofatturazione") Then
        TextRifIndfatt.AddContent(Language("htpdoc_indirizzofatturazione"))
      Else
        TextRifIndfatt.AddContent("indirizzo fatturazione")
      End If


      CellaRifIndFatt = RowRifInd.AddCell
      CellaRifIndFatt.Paddings.Vertical = 2
      CellaRifIndFatt.Paddings.Horizontal = 3
      CellaRifIndFatt.Width = New RelativeWidth(50)
      CellaRifIndFatt.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellaRifIndFatt.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      TextRifIndfatt = CellaRifIndFatt.AddText
      TextRifIndfatt.Alignment.Horizontal = Siberix.Report.Alignment.Left
      TextRifIndfatt.Style = StyleHead5
      If Language.ContainsKey("htpdoc_indirizzospedizione") Then
        TextRifIndfatt.AddContent(Language("htpdoc_indirizzospedizione"))
      Else
        TextRifIndfatt.AddContent("indirizzo spedizione")
      End If

      'Riga indirizzi
      Dim RowIndirizzi As Table.IRow = TableDestinazionje.AddRow

      Dim CellIndFatt As Table.ICell = RowIndirizzi.AddCell
      CellIndFatt.Paddings.Vertical = 2
      CellIndFatt.Paddings.Horizontal = 3
      CellIndFatt.Width = New RelativeWidth(50)
      CellIndFatt.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      CellIndFatt.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      Dim TextIndFatt As Siberix.Report.Text.IText = CellIndFatt.AddText
      TextIndFatt.Alignment.Horizontal = Siberix.Report.Alignment.Left
      TextIndFatt.Style = StyleHead4
      ' With a billing address key, the box shows four lines: the party name; street and number;
      ' postcode, locality and province; and the nation description looked up in an_nazioni.
      ' Without a key it shows only the party name.
      If TestataFattura.IndirizzoClieFatt > 0 Then
        Dim ObjIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)
        Dim IndirizzoTesto As String = AnagraficaFatturazione.RagioneSociale & Environment.NewLine & _
                                  ObjIndirizzo.Via & ", " & ObjIndirizzo.Civico

        IndirizzoTesto &= Environment.NewLine & _
                          ObjIndirizzo.CAP & " " & ObjIndirizzo.Localita & " " & ObjIndirizzo.Provincia

        IndirizzoTesto &= Environment.NewLine & _
                          (Utility.GetCodeValue(DBData, "an_nazioni", ObjIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString

        TextIndFatt.AddContent(IndirizzoTesto)
      Else
        Dim IndirizzoTesto As String = AnagraficaFatturazione.RagioneSociale
        TextIndFatt.AddContent(IndirizzoTesto)
      End If


      CellIndFatt = RowIndirizzi.AddCell
      CellIndFatt.Paddings.Vertical = 2
      CellIndFatt.Paddings.Horizontal = 3
      CellIndFatt.Width = New RelativeWidth(50)
      CellIndFatt.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      Dim TextIndSped As Siberix.Report.Text.IText = CellIndFatt.AddText
      TextIndSped.Alignment.Horizontal = Siberix.Report.Alignment.Left
      TextIndSped.Style = StyleHead4

      ' The shipping box has three sources, tried in order. The first is the invoice's own
      ' shipping address, when there is a single shipping reference and a positive address key.
      ' The second is the holder's first loaded address. The last is the holder's name alone. When
      ' an address has a Descrizione, that text replaces the party name on the first line.
      If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then
        Dim ObjIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
        Dim IndirizzoTesto As String = ""

        If If(ObjIndirizzo.Descrizione, "").Trim <> "" Then
          IndirizzoTesto &= ObjIndirizzo.Descrizione
        Else
          IndirizzoTesto &= AnagraficaSpedizione.RagioneSociale
        End If

        IndirizzoTesto &= Environment.NewLine & _
                          ObjIndirizzo.Via & ", " & ObjIndirizzo.Civico

        IndirizzoTesto &= Environment.NewLine & _
                          ObjIndirizzo.CAP & " " & ObjIndirizzo.Localita & " " & ObjIndirizzo.Provincia

        IndirizzoTesto &= Environment.NewLine & _
                          (Utility.GetCodeValue(DBData, "an_nazioni", ObjIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString

        TextIndSped.AddContent(IndirizzoTesto)
      ElseIf Intestatario.Indirizzi.Count > 0 Then
        ' Index 0 is whichever address PrelevaAnagraficaElementi in GeneraStampa returned first
        ' for the holder.
        Dim ObjIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = Intestatario.Indirizzi.Item(0)
        Dim IndirizzoTesto As String = ""

        If If(ObjIndirizzo.Descrizione, "").Trim <> "" Then
          IndirizzoTesto &= ObjIndirizzo.Descrizione
        Else
          IndirizzoTesto &= Intestatario.RagioneSociale
        End If

        IndirizzoTesto &= Environment.NewLine & _
                          ObjIndirizzo.Via & ", " & ObjIndirizzo.Civico

        IndirizzoTesto &= Environment.NewLine & _
                          ObjIndirizzo.CAP & " " & ObjIndirizzo.Localita & " " & ObjIndirizzo.Provincia

        IndirizzoTesto &= Environment.NewLine & _
                          (Utility.GetCodeValue(DBData, "an_nazioni", ObjIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString

        TextIndSped.AddContent(IndirizzoTesto)
      Else
        ' With no address at all, the box holds the holder's name followed by a line break.
        Dim IndirizzoTesto As String = Intestatario.RagioneSociale & Environment.NewLine
        TextIndSped.AddContent(IndirizzoTesto)
      End If

      'TABELLA DOCUMENTO
      TableDestinazionje = CellaIntestazione.AddTable

      '1B RIGA 
      RowIntestazione = TableDestinazionje.AddRow

      '1B RIGA 1 CELLA NUMERO FATTURA
      Dim rowIntest1 As Table.ICell = RowIntestazione.AddCell
      ' This table has a caption row and then a value row, each with six cells of 15, 15, 15, 25,
      ' 15 and 15 percent. The value cells must keep the same widths as the captions for the
      ' columns to line up.
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      Dim time As Siberix.Report.Text.IText = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead5
      ' Nota-type causali relabel the number and the date as note number and note date. "D01" gets
      ' no special case here, so a "D01" document whose causale is not of Nota type keeps the
      ' invoice captions.
      If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.Nota Then
        If Language.ContainsKey("htpdoc_numeronota") Then
          time.AddContent(Language("htpdoc_numeronota"))
        Else
          time.AddContent("NUMERO NOTA")
        End If
      Else
        If Language.ContainsKey("htpdoc_numerofattura") Then
          time.AddContent(Language("htpdoc_numerofattura"))
        Else
          time.AddContent("NUMERO FATTURA")
        End If
      End If

      'DATA FATTURA
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead5
      If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.Nota Then
        If Language.ContainsKey("htpdoc_datanota") Then
          time.AddContent(Language("htpdoc_datanota"))
        Else
          time.AddContent("DATA NOTA")
        End If
      Else
        If Language.ContainsKey("htpdoc_datafattura") Then
          time.AddContent(Language("htpdoc_datafattura"))
        Else
          time.AddContent("DATA FATTURA")
        End If
      End If

      'COD CLIENTE
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead5
      If Language.ContainsKey("htpdoc_cliente") Then
        time.AddContent(Language("htpdoc_cliente"))
      Else
        time.AddContent("CLIENTE")
      End If

      'CAUSALE
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(25)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead5
      If Language.ContainsKey("htpdoc_causale") Then
        time.AddContent(Language("htpdoc_causale"))
      Else
        time.AddContent("CAUSALE")
      End If


      'PARTITA IVA CLIENTE
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead5
      If Language.ContainsKey("htpdoc_partitaiva") Then
        time.AddContent(Language("htpdoc_partitaiva"))
      Else
        time.AddContent("P.IVA")
      End If

      'CODICE FISCALE
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead5
      If Language.ContainsKey("htpdoc_codicefiscale") Then
        time.AddContent(Language("htpdoc_codicefiscale"))
      Else
        time.AddContent("COD.FIS.")
      End If


      ' Value row. Only its first cell draws a left border and none draws a top border, so each
      ' caption and its value read as one framed box.
      RowIntestazione = TableDestinazionje.AddRow

      'NUMERO FATTURA
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead3
      time.AddContent(TestataFattura.NumeroFattura)

      'DATA FATTURA
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead3
      ' DataFattura is a yyyyMMdd integer. It is shown as dd/MM/yyyy only when Utility.IsDate
      ' accepts it; otherwise a single space is written, so an invalid date never reaches
      ' ParseExact.
      If Utility.IsDate(TestataFattura.DataFattura) Then
        time.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy"))
      Else
        time.AddContent(" ")
      End If

      'COD CLIENTE
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead4
      ' The customer code shown is IntestatarioOriginale, the same key used to load the holder,
      ' not ClienteFatturazione.
      time.AddContent(TestataFattura.IntestatarioOriginale)

      'CAUSALE
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(25)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead4

      If If(TestataFattura.Causale, "").Trim <> "" Then
        ' The causale description is read from an_causaliven by code. A blank code leaves the cell
        ' without content.
        time.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
      End If

      'PARTITA IVA CLIENTE
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead4

      ' The values "" and "0" both print as a space, so a party stored with a zero VAT number
      ' shows an empty box. The tax code below follows the same rule.
      If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
        time.AddContent(Intestatario.PartitaIVA)
      Else
        time.AddContent(" ")
      End If

      'CODICE FISCALE
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead4

      If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
        time.AddContent(Intestatario.CodiceFiscale)
      Else
        time.AddContent(" ")
      End If

      ' Third and fourth rows: captions and values for payment, delivery, shipping method, net
      ' weight and gross weight, at 23, 22, 25, 15 and 15 percent.
      RowIntestazione = TableDestinazionje.AddRow

      'MODALITA' PAGAMENTO
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(23)
      rowIntest1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead5
      If Language.ContainsKey("htpdoc_modalitapagamento") Then
        time.AddContent(Language("htpdoc_modalitapagamento"))
      Else
        time.AddContent("MODALITA' DI PAGAMENTO")
      End If

      'MODALITA CONSEGNA 
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(22)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead5
      If Language.ContainsKey("htpdoc_modalitaconsegna") Then
        time.AddContent(Language("htpdoc_modalitaconsegna"))
      Else
        time.AddContent("MODALITA CONSEGNA")
      End If

      'MODALITA SPEDIZIONE 
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(25)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead5
      If Language.ContainsKey("htpdoc_modalitaspedizione") Then
        time.AddContent(Language("htpdoc_modalitaspedizione"))
      Else
        time.AddContent("MODALITA SPEDIZIONE")
      End If

      'PESO NETTO 
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead5

      If Language.ContainsKey("htpdoc_pesonetto") Then
        time.AddContent(Language("htpdoc_pesonetto"))
      Else
        time.AddContent("PESO NETTO")
      End If

      'PESO LORDO
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead5

      If Language.ContainsKey("htpdoc_pesolordo") Then
        time.AddContent(Language("htpdoc_pesolordo"))
      Else
        time.AddContent("PESO LORDO")
      End If


      RowIntestazione = TableDestinazionje.AddRow

      'MODALITA' PAGAMENTO
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(23)
      ' This last row closes the frame, so every one of its cells carries a bottom border.
      rowIntest1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead4

      ' Each of the three mode cells reads the code's description from its own table (an_modpag,
      ' an_modcons, an_modsped) and writes a space when the code is blank.
      If If(TestataFattura.ModalitaPagamento, "").Trim <> "" Then
        time.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
      Else
        time.AddContent(" ")
      End If

      'MODALITA CONSEGNA
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(22)
      rowIntest1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead4

      If If(TestataFattura.ModalitaConsegna, "").Trim <> "" Then
        time.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
      Else
        time.AddContent(" ")
      End If


      'SPEDIZIONE
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(25)
      rowIntest1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Left
      time.Style = StyleHead4

      If If(TestataFattura.ModalitaSpedizione, "").Trim <> "" Then
        time.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
      Else
        time.AddContent(" ")
      End If

      'PESO NETTO
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Right
      time.Style = StyleHead4

      ' Weights print only when positive. Foreign holders, whose nation is neither 0 nor 82, get
      ' two decimals and the others get none, with separators from the current culture. Example:
      ' 12.345 prints as 12.35 KG abroad and as 12 KG otherwise.
      If TestataFattura.PesoNetto > 0 Then
        If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
          time.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
        Else
          time.AddContent(TestataFattura.PesoNetto.ToString("N0") & " KG")
        End If
      Else
        time.AddContent(" ")
      End If

      'PESO LORDO
      rowIntest1 = RowIntestazione.AddCell
      rowIntest1.Paddings.Vertical = 2
      rowIntest1.Paddings.Horizontal = 3
      rowIntest1.Width = New RelativeWidth(15)
      rowIntest1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      rowIntest1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      time = rowIntest1.AddText
      time.Alignment.Horizontal = Siberix.Report.Alignment.Right
      time.Style = StyleHead4

      If TestataFattura.PesoLordo > 0 Then
        If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
          ' The gross weight shown adds PesoPallet to PesoLordo, but the positive test looks at
          ' PesoLordo alone. For example, PesoLordo 100 with PesoPallet 15 prints 115, while
          ' PesoLordo 0 prints blank whatever the pallet weight.
          time.AddContent((TestataFattura.PesoLordo + TestataFattura.PesoPallet).ToString("N2") & " KG")
        Else
          time.AddContent((TestataFattura.PesoLordo + TestataFattura.PesoPallet).ToString("N0") & " KG")
        End If
      Else
        time.AddContent(" ")
      End If

    Catch ex As Exception
      ' Logged and not rethrown, so a header failure still lets the rows and totals be printed.
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

#Region "PDF BODY RIGHE DOCUMENTO"

  ''' <summary>
  ''' Adds one row to the container, whose single cell holds the rows table (top border, vertical
  ''' spacing 3). The column header and the page divider are set on that table, the data rows are
  ''' appended, and a closing row is appended last. Errors are logged and rethrown.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc(ByRef DBData As OdbcConnection, _
                                ByVal TablePrincipale As Table.ITable, _
                                ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                                ByRef ListaImponibili As Hashtable, _
                                ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, _
                                ByVal StampaImballi As Boolean, _
                                ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita _
                                )
    Try

      Dim RowBody As Table.IRow = TablePrincipale.AddRow
      Dim CellBody As Table.ICell = RowBody.AddCell

      Dim TableRows As Table.ITable = CellBody.AddTable
      TableRows.Spacings.Vertical = 3

      TableRows.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      ' Header and divider are attached to TableRows itself rather than appended as rows. The data
      ' rows and the closing row, by contrast, appear in the order they are added.
      PDF_Body_RigheDoc_Header(TableRows)
      PDF_Body_RigheDoc_Dati(DBData, TableRows, TestataFattura, ListaImponibili, Intestatario, StampaImballi, ObjCausale)
      PDF_Body_Divider(TableRows, TestataFattura)

      'FOOTER
      RowBody = TableRows.AddRow
      ' The closing row has seven cells, all with bottom and right borders and the header's
      ' widths, so that every column's vertical rule ends on one line after the last data or note
      ' row.
      CellBody = RowBody.AddCell
      CellBody.Width = New RelativeWidth(50)
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)

      Dim Group As Siberix.Report.IGroup = CellBody.AddGroup
      Dim Stretcher As Siberix.Report.IStretcher = Group.AddStretcher
      ' A stretcher with clearance 55 is the only content of the closing row; the other six cells
      ' are empty frames.
      Stretcher.Clearance = 55


      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)

      CellBody.Width = New RelativeWidth(5)

      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(10)

      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)

      CellBody.Width = New RelativeWidth(10)

      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)

      CellBody.Width = New RelativeWidth(10)

      CellBody = RowBody.AddCell
      CellBody.Width = New RelativeWidth(10)
      CellBody.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      CellBody = RowBody.AddCell
      CellBody.Width = New RelativeWidth(5)
      CellBody.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Builds the repeating column-title row of the rows table: seven filled cells of 50, 5, 10, 10,
  ''' 10, 10 and 5 percent for item, unit, quantity, price, discounts, net amount and VAT. Every
  ''' data builder adds its cells in this same order and with these widths. The "um" title is a
  ''' fixed literal, and the others come from Language with Italian fallbacks. Errors are logged and
  ''' swallowed.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Table.ITable)
    Try

      Dim StyleComune As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
      ' One brush is shared by all seven title cells as their background fill.
      Dim colorFila As New Graphics.SolidColorBrush(New Graphics.Color(128, 191, 231))

      Dim Header As Table.IHeader = TablePrincipale.Header
      Header.Repeat = True

      ' The header holds a single cell containing a nested zero-spacing table, so all seven titles
      ' sit inside that one header cell.
      Dim cell As Table.ICell = Header.AddCell

      Dim table As Table.ITable = cell.AddTable
      table.Spacings.All = 0


      Dim Row As Table.IRow = table.AddRow


      cell = Row.AddCell
      cell.Background.Brush = colorFila
      cell.Width = New RelativeWidth(50)
      cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)

      cell.Paddings.Vertical = 3
      cell.Paddings.Horizontal = 3
      cell.Alignment.Vertical = Alignment.Middle

      Dim text As Text.IText

      text = cell.AddText
      text.Alignment.Horizontal = Alignment.Left
      text.Style = StyleComune
      If Language.ContainsKey("htpdoc_articolo") Then
        text.AddContent(Language("htpdoc_articolo"))
      Else
        text.AddContent("articolo")
      End If

      cell = Row.AddCell
      cell.Background.Brush = colorFila
      cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Width = New RelativeWidth(5)
      cell.Paddings.Vertical = 3
      cell.Paddings.Horizontal = 3
      cell.Alignment.Vertical = Alignment.Middle

      text = cell.AddText
      text.Alignment.Horizontal = Alignment.Center
      text.Style = StyleComune
      text.AddContent("um")

      cell = Row.AddCell
      cell.Background.Brush = colorFila
      cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Width = New RelativeWidth(10)
      cell.Paddings.Vertical = 3
      cell.Paddings.Horizontal = 3
      cell.Alignment.Vertical = Alignment.Middle

      text = cell.AddText
      text.Alignment.Horizontal = Alignment.Center
      text.Style = StyleComune
      If Language.ContainsKey("htpdoc_quantita") Then
        text.AddContent(Language("htpdoc_quantita"))
      Else
        text.AddContent("quantità")
      End If

      cell = Row.AddCell
      cell.Background.Brush = colorFila
      cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Width = New RelativeWidth(10)
      cell.Paddings.Vertical = 3
      cell.Paddings.Horizontal = 3
      cell.Alignment.Vertical = Alignment.Middle

      text = cell.AddText
      text.Alignment.Horizontal = Alignment.Center
      text.Style = StyleComune
      If Language.ContainsKey("htpdoc_prezzo") Then
        text.AddContent(Language("htpdoc_prezzo"))
      Else
        text.AddContent("prezzo")
      End If

      cell = Row.AddCell
      cell.Background.Brush = colorFila
      cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Width = New RelativeWidth(10)

      cell.Paddings.Vertical = 3
      cell.Paddings.Horizontal = 3
      cell.Alignment.Vertical = Alignment.Middle

      text = cell.AddText
      text.Alignment.Horizontal = Alignment.Center
      text.Style = StyleComune
      If Language.ContainsKey("htpdoc_sconti") Then
        text.AddContent(Language("htpdoc_sconti"))
      Else
        text.AddContent("sconti")
      End If

      cell = Row.AddCell
      cell.Background.Brush = colorFila
      cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Width = New RelativeWidth(10)
      cell.Paddings.Vertical = 3
      cell.Paddings.Horizontal = 3
      cell.Alignment.Vertical = Alignment.Middle

      text = cell.AddText
      text.Alignment.Horizontal = Alignment.Center
      text.Style = StyleComune
      If Language.ContainsKey("htpdoc_importonetto") Then
        text.AddContent(Language("htpdoc_importonetto"))
      Else
        text.AddContent("importo netto")
      End If

      cell = Row.AddCell

      cell.Background.Brush = colorFila
      cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      cell.Width = New RelativeWidth(5)
      cell.Paddings.Vertical = 3
      cell.Paddings.Horizontal = 3

      cell.Alignment.Vertical = Alignment.Middle

      text = cell.AddText
      text.Alignment.Horizontal = Alignment.Center
      text.Style = StyleComune
      If Language.ContainsKey("htpdoc_iva") Then
        text.AddContent(Language("htpdoc_iva"))
      Else
        text.AddContent("iva")
      End If

      Header.Repeat = True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Loads the DDT by key, passes its yyyyMMdd date back through DataDDT and adds a bold-italic
  ''' seven-cell row whose first cell reads the label, the DDT number and the date as dd/MM/yyyy. If
  ''' the DDT is missing, the exception is logged and swallowed here: no row is added and DataDDT
  ''' keeps the value the caller passed in.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As OdbcConnection, _
                                                    ByRef Table As Siberix.Report.Table.ITable, _
                                                    ByVal ChiaveDDT As Integer, _
                                                    ByRef DataDDT As Integer)

    Try
      ' A DDT helper is created per call, bound to the same Login as the class's other helpers.
      Dim FunzioniDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
      Dim TestataDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
      If TestataDDT.Chiave <= 0 Then
        Throw New Exception("er_RecuperaTestataDDTVendita")
      End If

      ' This is written before any layout, so the caller's referenza lookup gets the DDT date even
      ' if drawing fails afterwards.
      DataDDT = TestataDDT.DataDDT

      ' The italic style then gets Bold set on its font, so DDT and reference lines print in bold
      ' italic.
      Dim styleStandard As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Italic), Graphics.Brushes.Black)
      styleStandard.Font.Bold = True
      Dim RowBody As Siberix.Report.Table.IRow = Table.AddRow

      Dim CellBody As Siberix.Report.Table.ICell = RowBody.AddCell
      CellBody.Width = New RelativeWidth(50)
      CellBody.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      ' Top padding of 8 separates each DDT group from the rows above it.
      CellBody.Paddings.Top = 8
      CellBody.Paddings.Bottom = 3

      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Dim Text As Siberix.Report.Text.IText

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = styleStandard


      Dim RiferimentiDDT As String = ""
      If Language.ContainsKey("htpdoc_riferimentiddt") Then
        RiferimentiDDT = Language("htpdoc_riferimentiddt")
      Else
        RiferimentiDDT = "Nostra DDT"
      End If

      ' The label, then ": ", then a space, the number and a space, so two spaces precede the
      ' number; for example the default label gives "Nostra DDT:  12 Del" followed by the date.
      RiferimentiDDT &= ": "

      RiferimentiDDT &= " " & TestataDDT.NumeroDDT & " "

      If Language.ContainsKey("htpdoc_del") Then
        RiferimentiDDT &= Language("htpdoc_del")
      Else
        RiferimentiDDT &= "Del"
      End If

      ' DataDDT must parse as yyyyMMdd. An invalid value throws after the row and its first cell
      ' were added, and the handler swallows it, so that row keeps only its empty first cell.
      RiferimentiDDT &= " " & Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")

      Text.AddContent(RiferimentiDDT)

      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      CellBody.Width = New RelativeWidth(5)
      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      ' The remaining six cells are empty framed cells whose widths match the column header.
      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Center
      Text.Style = styleStandard
      Text.AddContent(" ")

      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(10)
      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = styleStandard
      Text.AddContent("")

      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(10)
      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = styleStandard
      Text.AddContent("")

      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(10)
      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = styleStandard
      Text.AddContent("")

      CellBody = RowBody.AddCell
      CellBody.Width = New RelativeWidth(10)
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = styleStandard
      Text.AddContent("")

      CellBody = RowBody.AddCell
      CellBody.Width = New RelativeWidth(5)
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = styleStandard
      Text.AddContent("")

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Adds a bold-italic seven-cell row showing the label and ": ". When the line has reference
  ''' text, that text follows, and if DataRiferimenti is a valid yyyyMMdd date, " del " and the date
  ''' as dd/MM/yyyy. A blank reference still prints the bare label, for example "Riferimenti: ".
  ''' Errors are logged and swallowed.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, _
                                                    ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
    Try
      Dim styleStandard As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Italic), Graphics.Brushes.Black)
      styleStandard.Font.Bold = True
      Dim RowBody As Siberix.Report.Table.IRow = Table.AddRow

      Dim CellBody As Siberix.Report.Table.ICell = RowBody.AddCell
      CellBody.Width = New RelativeWidth(50)
      CellBody.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      CellBody.Paddings.Top = 8
      CellBody.Paddings.Bottom = 3

      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Dim Text As Siberix.Report.Text.IText

      'CELLA RIFERIMENTI
      Dim Nota As String = ""

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = styleStandard

      If Language.ContainsKey("htpdoc_riferimenti") Then
        Nota = Language("htpdoc_riferimenti")
      Else
        Nota = "Riferimenti"
      End If
      Nota &= ": "

      If If(RigaFattura.Riferimenti, "").Trim <> "" Then
        Nota &= RigaFattura.Riferimenti

        ' This space plus the leading space of " del " puts two spaces before "del".
        Nota &= " "

        If Utility.IsDate(RigaFattura.DataRiferimenti) Then
          Nota &= " del " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
        End If

      End If

      Text.AddContent(Nota)


      ' The six cells after the text are empty, apart from a space in the unit cell, and keep the
      ' header widths so the column rules continue through the reference row.
      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(5)
      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Center
      Text.Style = styleStandard
      Text.AddContent(" ")

      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(10)
      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = styleStandard
      Text.AddContent("")

      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(10)
      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = styleStandard
      Text.AddContent("")

      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(10)
      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = styleStandard
      Text.AddContent("")

      CellBody = RowBody.AddCell
      CellBody.Width = New RelativeWidth(10)
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = styleStandard
      Text.AddContent("")

      CellBody = RowBody.AddCell
      CellBody.Width = New RelativeWidth(5)
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Paddings.Vertical = 3
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = styleStandard
      Text.AddContent("")

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Adds a note row with the text in the 50% cell and six empty framed cells. KeepSolid is set on
  ''' the row so the library keeps it in one piece. PrimaNota is ByRef: the first note of a group
  ''' gets top padding 50 and clears the flag, and later notes of the group use padding 3. Callers
  ''' reset the flag to True before each group.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_Nota(ByRef Table As Siberix.Report.Table.ITable, _
                                          ByVal TestoNota As String, _
                                          ByRef PrimaNota As Boolean)
    Try
      Dim StyleStandard As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)

      Dim RowBody As Siberix.Report.Table.IRow = Table.AddRow
      RowBody.KeepSolid = True

      Dim CellBody As Siberix.Report.Table.ICell = RowBody.AddCell
      CellBody.Width = New RelativeWidth(50)
      CellBody.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      If PrimaNota Then
        CellBody.Paddings.Top = 50
        CellBody.Paddings.Bottom = 3

        PrimaNota = False
      Else
        CellBody.Paddings.Vertical = 3
      End If
      ' Horizontal padding is set after either branch, so both the first note and the following
      ' notes are indented by 3.
      CellBody.Paddings.Horizontal = 3
      CellBody.Alignment.Vertical = Alignment.Middle

      Dim Text As Siberix.Report.Text.IText
      Text = CellBody.AddText
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleStandard
      Text.AddContent(TestoNota)

      'CELLA UM
      CellBody = RowBody.AddCell
      CellBody.Paddings.Vertical = 3
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(5)


      'CELLA QUANTITA'
      CellBody = RowBody.AddCell
      CellBody.Paddings.Vertical = 3
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(10)

      'CELLA PREZZO
      CellBody = RowBody.AddCell
      CellBody.Paddings.Vertical = 3
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(10)

      'CELLA SCONTI
      CellBody = RowBody.AddCell
      CellBody.Paddings.Vertical = 3
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Width = New RelativeWidth(10)

      'CELLA IMPORTO RIGA 
      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Paddings.Vertical = 3
      CellBody.Width = New RelativeWidth(10)

      'CELLA IVA
      CellBody = RowBody.AddCell
      CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
      CellBody.Paddings.Vertical = 3
      CellBody.Width = New RelativeWidth(5)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try

  End Sub

  ''' <summary>
  ''' Writes the body rows in a fixed order. First come the head notes except company-bank notes,
  ''' then the head company-bank notes. Then come the invoice lines with their DDT, reference,
  ''' packing, tariff and detail rows, followed by the footer notes except company-bank notes. After
  ''' those come a fixed weight block for one customer code, the down-payment rows from
  ''' dt_fatven_acco and, last, the footer company-bank notes. Errors are logged and rethrown,
  ''' aborting the print.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As OdbcConnection, _
                                     ByRef Table As Siberix.Report.Table.ITable, _
                                     ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                                     ByRef ElencoImponibili As Hashtable, _
                                     ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, _
                                     ByVal StampaImballi As Boolean, _
                                     ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita _
                                     )

    Try
      Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)

      Dim styleStandard As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)

      Dim RowBody As Siberix.Report.Table.IRow
      Dim CellBody As Siberix.Report.Table.ICell
      Dim Text As Siberix.Report.Text.IText

      'NOTE TESTATA
      Dim FlagPrimaNota As Boolean = True
      ' One retrieval serves all four note passes. Each pass keeps notes whose FATTURA code field
      ' reads "true" after trimming, in any letter case.
      Dim RigheDocCollection As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Note, PWKernel.FunzioniCommenti.NoteDaRecuperare.Secondarie)
      For Each Nota As PWKernel.FunzioniCommenti.Nota In RigheDocCollection
        ' POSIZIONE must equal "TESTATA" after trimming, and this comparison is case-sensitive.
        If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" Then
          If (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
            ' Company-bank notes are held back for the next pass, so they print below all other
            ' head notes.
            If Nota.CampiCodice("TIPONOTA") <> PWKernel.FunzioniCommenti.TipoNota.BancaAzienda Then
              PDF_Body_RigheDoc_Dati_Nota(Table, Nota.Nota, FlagPrimaNota)
            End If
          End If
        End If
      Next

      ' Reset so that the first bank note also gets the large top padding of a new group.
      FlagPrimaNota = True
      For Each Nota As PWKernel.FunzioniCommenti.Nota In RigheDocCollection
        If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" Then
          If (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
            If Nota.CampiCodice("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.BancaAzienda Then
              PDF_Body_RigheDoc_Dati_Nota(Table, Nota.Nota, FlagPrimaNota)
            End If
          End If
        End If
      Next

      ' ChiaveDDT starts as "", so the first line always counts as a DDT change. Riferimenti and
      ' DataRiferimenti hold the previous line's values, so a reference row prints only when they
      ' change.
      Dim ChiaveDDT As String = ""
      Dim Riferimenti As String = ""
      Dim DataRiferimenti As Integer = 0
      Dim DataDDT As Integer = 0

      ' A DDT row is emitted on each change of key between consecutive lines, so lines of the same
      ' DDT that are not next to each other produce that DDT row again.
      For Each RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura In FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna, "", "")

        '- Scrive i numeri DDT
        If ChiaveDDT <> RigaFattura.ChiaveDDT.ToString Then

          ChiaveDDT = RigaFattura.ChiaveDDT.ToString

          'Recupero numero DDT
          If Integer.Parse(ChiaveDDT) > 0 Then
            ' A positive key prints the DDT row and updates DataDDT. Key 0 clears DataDDT, so the
            ' referenza lookup below falls back to the line's own date.
            Call PDF_Body_RigheDoc_Dati_RiferimentiDDT(DBData, Table, ChiaveDDT, DataDDT)
          Else
            DataDDT = 0
          End If

          'azzera i riferimenti
          Riferimenti = ""
          ' Clearing the tracked values forces the reference row to print again under each new
          ' DDT, unless the line's reference is blank with date 0, which equals the cleared
          ' values. Example: lines (DDT 5, "A"), (DDT 5, "A"), (DDT 7, "A") print DDT 5, "A",
          ' line, line, DDT 7, "A", line.
          DataRiferimenti = 0

        End If


        '- Scrive i riferimenti
        If RigaFattura.Riferimenti <> Riferimenti OrElse RigaFattura.DataRiferimenti <> DataRiferimenti Then
          ' Reached on the first line of a DDT group or whenever the reference text or date
          ' differs from the previous line. In VB string comparison a Nothing reference equals "".
          Call PDF_Body_RigheDoc_Dati_Riferimenti(Table, RigaFattura)

        End If

        Riferimenti = RigaFattura.Riferimenti
        DataRiferimenti = RigaFattura.DataRiferimenti


        '1B CICLO
        RowBody = Table.AddRow

        ' Item rows split the 50% item column into 23% for the description and 27% for the
        ' customer's code, so these rows have eight cells while their outer borders still match
        ' the header.
        CellBody = RowBody.AddCell
        CellBody.Width = New RelativeWidth(23)
        CellBody.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Paddings.Top = 5
        CellBody.Paddings.Horizontal = 3
        CellBody.Alignment.Vertical = Alignment.Middle

        Text = CellBody.AddText
        Text.Alignment.Horizontal = Alignment.Left
        Text.Style = styleStandard

        'ARTICOLO DESCRIZIONE
        Select Case RigaFattura.TipoRiga

          ' The first cell depends on the line type. Articles show the product code, expense items
          ' show the description from an_vocidispesa, and text, other and equipment lines show
          ' DescrizioneProdotto. Any other type leaves the text empty.
          Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo
            Text.AddContent(RigaFattura.Prodotto)


          Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa
            Text.AddContent(Utility.GetCodeValue(DBData, "an_vocidispesa", RigaFattura.Prodotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)


          Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo
            Text.AddContent(RigaFattura.DescrizioneProdotto)

          Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Diverso
            Text.AddContent(RigaFattura.DescrizioneProdotto)

          Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Attrezzature
            Text.AddContent(RigaFattura.DescrizioneProdotto)


        End Select

        'CODICE REFERENZA
        CellBody = RowBody.AddCell
        CellBody.Width = New RelativeWidth(27)
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Paddings.Top = 5
        CellBody.Paddings.Horizontal = 3
        CellBody.Alignment.Vertical = Alignment.Middle

        Text = CellBody.AddText
        Text.Style = styleStandard
        ' The referenza is looked up at the DDT date when DataDDT passes IsDate, otherwise at the
        ' line's DataFattura. For example, a line under a DDT keeps the DDT's date even when the
        ' invoice date is later.
        Dim DataOrdine As Integer = RigaFattura.DataFattura
        If Utility.IsDate(DataDDT) Then
          DataOrdine = DataDDT
        End If

        ' Both lookups run for every line. A code stored on the line itself (ReferenzaRiga) takes
        ' precedence, and the product-and-customer referenza is shown only when the line has none.
        Dim ReferenzaRiga As PWKernel.FunzioniFattureVendita.ReferenzaRiga = FunzioniFattureVendita.RecuperaReferenzaRiga(DBData, RigaFattura.Chiave)
        ' The same Referenza is also passed to the tariff builder further down.
        Dim Referenza As PWKernel.FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, RigaFattura.Prodotto, RigaFattura.CodiceIntestatario, DataOrdine)

        If ReferenzaRiga.Chiave > 0 Then
          Dim Vostro As String = ""

          If Language.ContainsKey("htpdoc_vostrocodice") Then
            Vostro = Language("htpdoc_vostrocodice")
          Else
            Vostro = "vs. codice"
          End If

          Vostro &= ": " & ReferenzaRiga.CodiceReferenza

          Text.AddContent(Vostro)
        Else
          If Referenza.Chiave > 0 Then
            Dim Vostro As String = ""

            If Language.ContainsKey("htpdoc_vostrocodice") Then
              Vostro = Language("htpdoc_vostrocodice")
            Else
              Vostro = "vs. codice"
            End If

            Vostro &= ": " & Referenza.CodiceReferenzaProdotto

            Text.AddContent(Vostro)
          Else
            Text.AddContent("")
          End If
        End If

        'UNITA' DI MISURA
        CellBody = RowBody.AddCell
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(5)
        CellBody.Paddings.Top = 5
        CellBody.Paddings.Horizontal = 3
        CellBody.Alignment.Vertical = Alignment.Middle
        ' Unit and quantity appear only for article and equipment lines; for other types these
        ' cells stay empty but keep their borders.
        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Attrezzature Then
          Text = CellBody.AddText
          Text.Alignment.Horizontal = Alignment.Center
          Text.Style = styleStandard
          Text.AddContent(RigaFattura.UnitaMisura)
        End If

        'QUANTITA'
        CellBody = RowBody.AddCell
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(10)
        CellBody.Paddings.Top = 5
        CellBody.Paddings.Horizontal = 3
        CellBody.Alignment.Vertical = Alignment.Middle

        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Attrezzature Then
          Text = CellBody.AddText
          Text.Alignment.Horizontal = Alignment.Right
          Text.Style = styleStandard
          ' The N0 format prints quantities without decimals, so a fractional quantity is shown as
          ' a whole number.
          Text.AddContent(RigaFattura.Quantita.ToString("N0"))
        End If

        'PREZZO
        CellBody = RowBody.AddCell
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(10)
        CellBody.Paddings.Top = 5
        CellBody.Paddings.Horizontal = 3
        CellBody.Alignment.Vertical = Alignment.Middle

        Text = CellBody.AddText
        Text.Alignment.Horizontal = Alignment.Right
        Text.Style = styleStandard
        ' The price uses five decimals and is printed for every line type except text lines.
        If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo Then
          Text.AddContent(RigaFattura.Prezzo.ToString("N5"))
        End If

        'SCONTI 
        CellBody = RowBody.AddCell
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(10)
        CellBody.Paddings.Top = 5
        CellBody.Paddings.Horizontal = 3
        CellBody.Alignment.Vertical = Alignment.Middle

        Text = CellBody.AddText
        Text.Alignment.Horizontal = Alignment.Right
        Text.Style = styleStandard
        If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo Then
          Dim Sconti As String = ""
          ' Only non-zero discounts are listed, joined by commas, each with two decimals and "%".
          ' For example, Sconto1 10, Sconto2 0 and Sconto3 5 give "10.00%,5.00%" where "." is the
          ' decimal mark, and three zeros give an empty cell.
          If RigaFattura.Sconto1 <> 0 Then
            Sconti &= RigaFattura.Sconto1.ToString("N") & "%"
          End If
          If RigaFattura.Sconto2 <> 0 Then
            Sconti &= If(Sconti = "", "", ",") & RigaFattura.Sconto2.ToString("N") & "%"
          End If
          If RigaFattura.Sconto3 <> 0 Then
            Sconti &= If(Sconti = "", "", ",") & RigaFattura.Sconto3.ToString("N") & "%"
          End If

          Text.AddContent(Sconti)
        End If

        'IMPORTO RIGA
        CellBody = RowBody.AddCell
        CellBody.Width = New RelativeWidth(10)
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Paddings.Top = 5
        CellBody.Paddings.Horizontal = 3
        CellBody.Alignment.Vertical = Alignment.Middle

        Text = CellBody.AddText
        Text.Alignment.Horizontal = Alignment.Right
        Text.Style = styleStandard

        If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo Then
          ' When the causale's InvertiImportoImposta flag is set, every non-text line shows 0 with
          ' two decimals instead of its amount; otherwise VaTot is rounded to two decimals and
          ' shown.
          If ObjCausale.InvertiImportoImposta Then
            Text.AddContent(Math.Round(0D, 2).ToString("N"))
          Else
            Text.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N"))
          End If
        End If

        'IVA
        CellBody = RowBody.AddCell
        CellBody.Width = New RelativeWidth(5)
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Paddings.Top = 5
        CellBody.Paddings.Horizontal = 3
        CellBody.Alignment.Vertical = Alignment.Middle

        Text = CellBody.AddText
        Text.Alignment.Horizontal = Alignment.Center
        Text.Style = styleStandard

        If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo Then
          Text.AddContent(RigaFattura.CodiceIva)
        End If

        ' Packing rows go directly under their line, and only when the caller asked for them
        ' through StampaImballi.
        If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo Then
          If StampaImballi Then
            PDF_Body_RigheDoc_Dati_Imballi(DBData, Table, RigaFattura)
          End If
        End If

        Dim DatiProdotto As PWKernel.FunzioniProdotti.Prodotto
        ' Only article lines load the product. A missing product throws with its code, and because
        ' this method rethrows, the whole print is aborted.
        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then
          DatiProdotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, False, False)
          If If(DatiProdotto.Codice, "").Trim = "" Then
            Throw New Exception("er_PrelevaProdotto_" & RigaFattura.Prodotto)
          End If

          Call PDF_Body_RigheDoc_Dati_TariffaDogonale(DBData, Table, RigaFattura, Intestatario, DatiProdotto, Referenza)
        End If

        ' Detail notes come last, after the packing and tariff rows, and are checked for every
        ' line type.
        PDF_Body_RigheDoc_Dati_RigaDettagliata(DBData, Table, RigaFattura)
      Next

      ' The two footer passes mirror the head passes but select POSIZIONE "FONDO".
      FlagPrimaNota = True
      For Each Nota As PWKernel.FunzioniCommenti.Nota In RigheDocCollection
        If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" Then
          If (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
            If Nota.CampiCodice("TIPONOTA") <> PWKernel.FunzioniCommenti.TipoNota.BancaAzienda Then
              PDF_Body_RigheDoc_Dati_Nota(Table, Nota.Nota, FlagPrimaNota)
            End If
          End If
        End If
      Next

      ' Only the holder code in this comparison gets an extra block, with fixed English captions,
      ' for pallets, cartons, gross weight and net weight. The gross figure again adds PesoPallet
      ' to PesoLordo; for example 300 plus 25 gives 325.00 Kgs.
      If TestataFattura.IntestatarioOriginale = "C000022" Then
        'PESO NETTO e ALTRO
        RowBody = Table.AddRow
        RowBody.KeepSolid = True

        CellBody = RowBody.AddCell
        ' This block splits the item column 25/25 so that the captions and figures sit side by
        ' side. The six caption lines pair with six value lines, the last two of which are blank.
        CellBody.Width = New RelativeWidth(25)
        CellBody.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Paddings.Vertical = 3

        CellBody.Paddings.Horizontal = 3
        CellBody.Alignment.Vertical = Alignment.Middle

        'CELLA NOTA
        Text = CellBody.AddText
        Text.Alignment.Horizontal = Alignment.Left
        Text.Style = styleStandard

        Dim Dati As String = "No. pallet"
        Dati &= Environment.NewLine & "No. Carton Boxes"
        Dati &= Environment.NewLine & "Gross Weight"
        Dati &= Environment.NewLine & "Net Weight"
        Dati &= Environment.NewLine & "Trasporto stradale"
        Dati &= Environment.NewLine & "EX-Works Borgo Esempio (XX)"

        Text.AddContent(Dati)

        CellBody = RowBody.AddCell
        CellBody.Width = New RelativeWidth(25)
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Paddings.Vertical = 3
        CellBody.Paddings.Horizontal = 3
        CellBody.Alignment.Vertical = Alignment.Middle

        Text = CellBody.AddText
        Text.Alignment.Horizontal = Alignment.Left
        Text.Style = styleStandard

        ' Pallets and cartons are printed with no decimals, and gross and net weight with two
        ' decimals and " Kgs".
        Dati = TestataFattura.Pallet.ToString("N0")
        Dati &= Environment.NewLine & TestataFattura.Colli.ToString("N0")
        Dati &= Environment.NewLine & (TestataFattura.PesoLordo + TestataFattura.PesoPallet).ToString("N2") & " Kgs"
        Dati &= Environment.NewLine & TestataFattura.PesoNetto.ToString("N2") & " Kgs"
        Dati &= Environment.NewLine & " "
        Dati &= Environment.NewLine & " "

        Text.AddContent(Dati)


        'CELLA UM
        CellBody = RowBody.AddCell
        CellBody.Paddings.Vertical = 3
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(5)


        'CELLA QUANTITA'
        CellBody = RowBody.AddCell
        CellBody.Paddings.Vertical = 3
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(10)

        'CELLA PREZZO
        CellBody = RowBody.AddCell
        CellBody.Paddings.Vertical = 3
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(10)

        'CELLA SCONTI
        CellBody = RowBody.AddCell
        CellBody.Paddings.Vertical = 3
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(10)

        'CELLA IMPORTO RIGA 
        CellBody = RowBody.AddCell
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Paddings.Vertical = 3
        CellBody.Width = New RelativeWidth(10)

        'CELLA IVA
        CellBody = RowBody.AddCell
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Paddings.Vertical = 3
        CellBody.Width = New RelativeWidth(5)
      End If

      ' LineaAccapo gives the first down-payment row a top padding of 13 on every cell, separating
      ' the block from the rows above. It is cleared at the end of each iteration.
      Dim LineaAccapo As Boolean = True
      ' Down payments are read with a direct query on dt_fatven_acco filtered by the invoice key.
      ' Each record needs DATA in yyyyMMdd form and a VALORE that parses as Decimal; otherwise the
      ' parse throws and aborts the print.
      Dim Query As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
      Dim Command As New OdbcCommand(Query, DBData)
      Dim adapter As New OdbcDataAdapter(Command)
      Dim data As New DataTable

      adapter.Fill(data)
      ' One row per record, in the order the query returns them; the statement has no ORDER BY.
      For Each Riga In data.Rows

        RowBody = Table.AddRow

        CellBody = RowBody.AddCell
        CellBody.Width = New RelativeWidth(50)
        CellBody.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

        If LineaAccapo Then
          CellBody.Paddings.Top = 13
          CellBody.Paddings.Bottom = 3
        Else
          CellBody.Paddings.Vertical = 3
        End If

        CellBody.Paddings.Horizontal = 3
        CellBody.Alignment.Vertical = Alignment.Middle

        Text = CellBody.AddText
        Text.Alignment.Horizontal = Alignment.Left
        Text.Style = styleStandard
        ' The text is a fixed Italian phrase that ignores Language, then the date as dd/MM/yyyy,
        ' two spaces, and the amount with two decimals.
        Text.AddContent("Già pagato con acconto in data " & Date.ParseExact(Riga("DATA"), "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & " " & " " & Decimal.Parse(Riga("VALORE")).ToString("N"))

        CellBody = RowBody.AddCell

        If LineaAccapo Then
          CellBody.Paddings.Top = 13
          CellBody.Paddings.Bottom = 3
        Else
          CellBody.Paddings.Vertical = 3
        End If
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(5)


        CellBody = RowBody.AddCell

        If LineaAccapo Then
          CellBody.Paddings.Top = 13
          CellBody.Paddings.Bottom = 3
        Else
          CellBody.Paddings.Vertical = 3
        End If
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(10)


        CellBody = RowBody.AddCell

        If LineaAccapo Then
          CellBody.Paddings.Top = 13
          CellBody.Paddings.Bottom = 3
        Else
          CellBody.Paddings.Vertical = 3
        End If
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(10)

        CellBody = RowBody.AddCell

        If LineaAccapo Then
          CellBody.Paddings.Top = 13
          CellBody.Paddings.Bottom = 3
        Else
          CellBody.Paddings.Vertical = 3
        End If
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        CellBody.Width = New RelativeWidth(10)

        'CELLA IMPORTO RIGA
        CellBody = RowBody.AddCell
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

        If LineaAccapo Then
          CellBody.Paddings.Top = 13
          CellBody.Paddings.Bottom = 3
        Else
          CellBody.Paddings.Vertical = 3
        End If
        CellBody.Width = New RelativeWidth(10)

        CellBody = RowBody.AddCell
        CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

        If LineaAccapo Then
          CellBody.Paddings.Top = 13
          CellBody.Paddings.Bottom = 3
        Else
          CellBody.Paddings.Vertical = 3
        End If
        CellBody.Width = New RelativeWidth(5)

        LineaAccapo = False
      Next

      ' Company-bank footer notes come last, after the down-payment rows.
      FlagPrimaNota = True
      For Each Nota As PWKernel.FunzioniCommenti.Nota In RigheDocCollection
        If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" Then
          If (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
            If Nota.CampiCodice("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.BancaAzienda Then
              PDF_Body_RigheDoc_Dati_Nota(Table, Nota.Nota, FlagPrimaNota)
            End If
          End If
        End If
      Next

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Throw
    End Try

  End Sub

  ''' <summary>
  ''' Prints the line's own notes whose RIPORTASUFATTURA field reads "true" and whose TIPONOTA is
  ''' not the plain Note type. Each goes into a seven-cell row with 7-point italic text indented by
  ''' 8. AddRichContent is used, so markup inside the note text is interpreted rather than printed.
  ''' Errors are logged and swallowed.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_RigaDettagliata(ByRef DBData As OdbcConnection, _
                                          ByRef Table As Siberix.Report.Table.ITable, _
                                          ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)

    Try
      Dim Stylenota As New Text.Style(New Graphics.Font("Arial", 7, Graphics.FontStyle.Italic), Graphics.Brushes.Black)

      For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
        If (Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" Then
          ' Prefixing "0" leaves a numeric code's value unchanged ("3" becomes "03") while an
          ' empty code becomes "0", so the comparison with the enum always has a number to read.
          If ("0" & Nota.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.Note Then

            Dim RowBody As Siberix.Report.Table.IRow = Table.AddRow
            Dim CellBody As Siberix.Report.Table.ICell = RowBody.AddCell

            CellBody.Width = New RelativeWidth(50)
            CellBody.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellBody.Paddings.Right = 3
            CellBody.Paddings.Left = 8
            CellBody.Alignment.Vertical = Alignment.Middle

            Dim Text As Siberix.Report.Text.IText
            Text = CellBody.AddText
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = Stylenota
            Text.AddRichContent(Nota.Nota)

            ' The six trailing cells carry only right borders and the header widths, so the note
            ' row continues the column rules.
            CellBody = RowBody.AddCell
            CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellBody.Width = New RelativeWidth(5)
            CellBody = RowBody.AddCell
            CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellBody.Width = New RelativeWidth(10)
            CellBody = RowBody.AddCell
            CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellBody.Width = New RelativeWidth(10)

            CellBody = RowBody.AddCell
            CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellBody.Width = New RelativeWidth(10)

            CellBody = RowBody.AddCell
            CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellBody.Width = New RelativeWidth(10)

            CellBody = RowBody.AddCell
            CellBody.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellBody.Width = New RelativeWidth(5)
          End If
        End If
      Next

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try

  End Sub


  ''' <summary>
  ''' Loads the packing entries of a line and prints one row for each entry that has a component
  ''' code and is of the Imballo component type; other entries are skipped. Errors are logged and
  ''' swallowed, so a failing lookup drops the remaining packing rows of that line only.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_Imballi(ByRef DBData As OdbcConnection, _
                                        ByRef Table As Siberix.Report.Table.ITable, _
                                        ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)

    Try
      Dim StyleStandard As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)

      Dim Imballi As ArrayList = FunzioniFattureVendita.RecuperaImballiRigaFattura(DBData, RigaFattura.Chiave)
      For Each Imballo As PWKernel.FunzioniFattureVendita.ImballoRigaFattura In Imballi
        If If(Imballo.CodiceComponente, "").Trim <> "" Then
          If Imballo.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.Imballo Then
            Dim Riga As Table.IRow = Table.AddRow

            Dim Cella As Table.ICell = Riga.AddCell
            Cella.Width = New RelativeWidth(50)
            Cella.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cella.Paddings.Right = 3
            Cella.Paddings.Left = 10
            Cella.Alignment.Vertical = Alignment.Middle

            Dim Testo As Text.IText = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleStandard
            ' The text is "packing: ", the package count without decimals, the component
            ' description from an_prod, " for ", the assigned quantity without decimals and the
            ' invoice line's unit. For example, 4 packages for 200 units print the 4, the
            ' description, "for 200" and the line's unit.
            Testo.AddContent("packing: " & Imballo.QuantitaImballi.ToString("N0") & " " & Utility.GetCodeValue(DBData, "an_prod", Imballo.CodiceComponente, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString & " for " & Imballo.QuantitaAssegnata.ToString("N0") & " " & RigaFattura.UnitaMisura)

            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(5)
            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella = Riga.AddCell
            Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(5)
          End If
        End If
      Next

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub


  ''' <summary>
  ''' Adds a "customs tariff: " row with the line's TariffaDoganale for article lines when the
  ''' holder's nation is not 82. Unlike the dictionary choice in GeneraStampa, nation 0 passes this
  ''' test, so a holder with no nation gets the tariff row while reading Italian labels. Errors are
  ''' logged and swallowed.
  ''' </summary>
  Private Sub PDF_Body_RigheDoc_Dati_TariffaDogonale(ByRef DBData As OdbcConnection, _
                                        ByRef Table As Siberix.Report.Table.ITable, _
                                        ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, _
                                        ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, _
                                        ByVal Prodotto As PWKernel.FunzioniProdotti.Prodotto, _
                                        ByVal Referenza As PWKernel.FunzioniProdotti.ReferenzaProdotto)

    Try
      If Intestatario.Nazione <> 82 AndAlso RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then

        Dim StyleStandard As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
        Dim Riga As Table.IRow = Table.AddRow

        ' The row keeps the seven-column layout, with the text in the 50% cell indented by 10 and
        ' six empty framed cells after it.
        Dim Cella As Table.ICell = Riga.AddCell
        Cella.Width = New RelativeWidth(50)
        Cella.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
        Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        Cella.Paddings.Right = 3
        Cella.Paddings.Left = 10
        Cella.Alignment.Vertical = Alignment.Middle

        Dim Testo As Text.IText = Cella.AddText
        Testo.Alignment.Horizontal = Alignment.Left
        Testo.Style = StyleStandard
        Testo.AddContent("customs tariff: " & RigaFattura.TariffaDoganale)

        Cella = Riga.AddCell
        Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        Cella.Width = New RelativeWidth(5)
        Cella = Riga.AddCell
        Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        Cella.Width = New RelativeWidth(10)
        Cella = Riga.AddCell
        Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        Cella.Width = New RelativeWidth(10)
        Cella = Riga.AddCell
        Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        Cella.Width = New RelativeWidth(10)
        Cella = Riga.AddCell
        Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        Cella.Width = New RelativeWidth(10)
        Cella = Riga.AddCell
        Cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        Cella.Width = New RelativeWidth(5)

      End If

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

  ''' <summary>
  ''' Sets the rows table's divider, with Inner enabled, to one top-bordered cell holding a centred
  ''' continuation message. The message is fixed Italian and does not use Language. Errors are
  ''' logged and swallowed.
  ''' </summary>
  Private Sub PDF_Body_Divider(ByRef TablePrincipale As Table.ITable, _
                               ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
    Try

      Dim StyleComune As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)


      Dim divider As Table.IDivider = TablePrincipale.Divider
      divider.Inner = True

      Dim cell As Table.ICell = divider.AddCell
      Dim tab As Table.ITable = cell.AddTable
      tab.Spacings.All = 0
      tab.Paddings.All = 0

      Dim row As Table.IRow = tab.AddRow
      cell = row.AddCell
      cell.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

      cell.Alignment.Vertical = Alignment.Middle
      Dim times As Text.IText = cell.AddText
      times.Style = StyleComune
      times.Alignment = Siberix.Report.TextAlignment.Center
      times.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#Region "PDF BODY FOOTER"
  ''' <summary>
  ''' Delegates the totals area to PDF_Body_Footer_TotaleFattura. Errors are logged and swallowed,
  ''' so a totals failure still lets the file be published.
  ''' </summary>
  Private Sub PDF_Body_Footer(ByRef DBData As OdbcConnection, _
                              ByRef Table As Siberix.Report.Table.ITable, _
                              ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                              ByVal ElencoImponibili As Hashtable, _
                              ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

    Try
      Dim styleStandardBold As New Text.Style(New Graphics.Font("Arial", 9, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
      Dim styleStandard As New Text.Style(New Graphics.Font("Arial", 9), Graphics.Brushes.Black)

      'TOTALE FATTURA
      PDF_Body_Footer_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Appends one row, fixed at height 50, to the container table. It has three boxes: VAT summary
  ''' (33%), due dates (42%) and totals (25%). The VAT box lists each tax entry with its exemption
  ''' description, taxable amount and tax, then an exemption note if one applies. Errors, including
  ''' an unknown VAT code, are logged and swallowed, leaving the row as far as it was built.
  ''' </summary>
  Private Sub PDF_Body_Footer_TotaleFattura(ByRef DBData As OdbcConnection, _
                                            ByRef Table As Siberix.Report.Table.ITable, _
                                            ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                                            ByVal ElencoImponibili As Hashtable, _
                                            ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

    Try
      Dim styleStandardBold As New Text.Style(New Graphics.Font("Arial", 9, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
      Dim styleStandard As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
      ' stylePrezzo, at size 4, is used for the tiny captions of the VAT and due-date boxes;
      ' styleNoteIva, at size 6, is used for their values.
      Dim stylePrezzo As New Text.Style(New Graphics.Font("Arial", 4), Graphics.Brushes.Black)
      Dim styleNoteIva As New Text.Style(New Graphics.Font("Arial", 6), Graphics.Brushes.Black)

      Dim Row As Table.IRow = Table.AddRow
      Row.Height = New FixedHeight(50)

      Dim Cell As Table.ICell
      Cell = Row.AddCell
      Cell.Width = New RelativeWidth(33)
      Cell.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
      Cell.Paddings.Vertical = 1
      Cell.Paddings.Horizontal = 1
      Cell.Alignment.Vertical = Alignment.Top

      'NOTE IVA
      Dim TableIva As Table.ITable = Cell.AddTable
      Dim rowIva As Table.IRow = TableIva.AddRow
      ' The caption row gives 50% to the code text and 25% each to taxable amount and tax; every
      ' tax row below uses the same split.
      Dim cellIva As Table.ICell = rowIva.AddCell
      Dim textIva As Text.IText
      cellIva.Paddings.Vertical = 1
      cellIva.Paddings.Horizontal = 1
      cellIva.Width = New RelativeWidth(50)
      textIva = cellIva.AddText
      textIva.Style = stylePrezzo
      If Language.ContainsKey("htpdoc_iva") Then
        textIva.AddContent(Language("htpdoc_iva"))
      Else
        textIva.AddContent("iva")
      End If

      cellIva = rowIva.AddCell
      cellIva.Paddings.Vertical = 1
      cellIva.Paddings.Horizontal = 1
      cellIva.Width = New RelativeWidth(25)
      textIva = cellIva.AddText
      textIva.Alignment.Horizontal = Alignment.Left
      textIva.Style = stylePrezzo
      If Language.ContainsKey("htpdoc_imponibile") Then
        textIva.AddContent(Language("htpdoc_imponibile"))
      Else
        textIva.AddContent("imponibile")
      End If

      cellIva = rowIva.AddCell
      cellIva.Paddings.Vertical = 1
      cellIva.Paddings.Horizontal = 1
      cellIva.Width = New RelativeWidth(25)
      textIva = cellIva.AddText
      textIva.Alignment.Horizontal = Alignment.Center
      textIva.Style = stylePrezzo
      If Language.ContainsKey("htpdoc_imposta") Then
        textIva.AddContent(Language("htpdoc_imposta"))
      Else
        textIva.AddContent("imposta")
      End If

      'ELENCO IVA
      Dim ElencoImposte As ArrayList = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBData, TestataFattura.Chiave)
      ' A Nothing or empty list leaves only the caption row in the VAT box.
      If ElencoImposte IsNot Nothing AndAlso ElencoImposte.Count > 0 Then

        Dim AssoggettamentoFiscale As New PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale

        For Each ImpostaFattura As PWKernel.FunzioniFattureVendita.CoGeImposteFat In ElencoImposte
          ' Each tax code is resolved to its exemption record. An unknown code throws, which ends
          ' the whole totals row early, including due dates and totals.
          AssoggettamentoFiscale = FunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DBData, ImpostaFattura.CodIva)
          If If(AssoggettamentoFiscale.Codice, "").Trim = "" Then
            Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & ImpostaFattura.CodIva)
          End If

          rowIva = TableIva.AddRow
          cellIva = rowIva.AddCell
          cellIva.Paddings.Vertical = 1
          cellIva.Paddings.Horizontal = 1
          cellIva.Width = New RelativeWidth(50)
          textIva = cellIva.AddText
          textIva.Alignment.Horizontal = Alignment.Left
          textIva.Style = styleNoteIva
          ' With an extra description, the cell shows the code, " - ", the extra description, a
          ' "<br>" line break and the base description; otherwise it shows one line with the code,
          ' " - " and the description.
          If If(AssoggettamentoFiscale.DescrizioneAggiuntiva, "").Trim <> "" Then
            textIva.AddRichContent(If(AssoggettamentoFiscale.Codice, "").Trim & " - " & If(AssoggettamentoFiscale.DescrizioneAggiuntiva, "").Trim & "<br>" & If(AssoggettamentoFiscale.Descrizione, "").Trim)
          Else
            textIva.AddContent(If(AssoggettamentoFiscale.Codice, "").Trim & " - " & If(AssoggettamentoFiscale.Descrizione, "").Trim)
          End If

          cellIva = rowIva.AddCell
          cellIva.Paddings.Vertical = 1
          cellIva.Paddings.Horizontal = 1
          cellIva.Width = New RelativeWidth(25)
          textIva = cellIva.AddText
          textIva.Alignment.Horizontal = Alignment.Right
          textIva.Style = styleNoteIva
          ' The amounts are printed as stored, with two decimals and no sign change.
          textIva.AddContent(ImpostaFattura.Importo.ToString("N"))

          cellIva = rowIva.AddCell
          cellIva.Paddings.Vertical = 1
          cellIva.Paddings.Horizontal = 1
          cellIva.Width = New RelativeWidth(25)
          textIva = cellIva.AddText
          textIva.Alignment.Horizontal = Alignment.Right
          textIva.Style = styleNoteIva
          textIva.AddContent(ImpostaFattura.Imposta.ToString("N"))
        Next
      End If

      Dim DichiarazioneEsenzione As New PWKernel.FunzioniElementi.DichiarazioneEsenzione

      'RECUPERO NOTA ES IVA 
      If TestataFattura.EsenzioneIva > 0 Then
        ' Only a positive EsenzioneIva loads a declaration. Its Nota is printed on a full-width
        ' row when the loaded Codice is positive.
        DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
      ElseIf TestataFattura.EsenzioneIva = -1 Then

      End If

      If DichiarazioneEsenzione.Codice > 0 Then
        rowIva = TableIva.AddRow
        cellIva = rowIva.AddCell
        cellIva.Paddings.Vertical = 1
        cellIva.Paddings.Horizontal = 1
        cellIva.Width = New RelativeWidth(100)
        textIva = cellIva.AddText
        textIva.Alignment.Horizontal = Alignment.Left
        textIva.Style = styleStandard
        textIva.AddContent(DichiarazioneEsenzione.Nota)
      End If

      ' Due-date box: a caption row, then up to three rows of three cells each.
      Cell = Row.AddCell
      Cell.Width = New RelativeWidth(42)
      Cell.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
      Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
      Cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)

      Cell.Paddings.Vertical = 1
      Cell.Paddings.Horizontal = 1
      Cell.Alignment.Vertical = Alignment.Top

      'SCADENZE
      Dim TableScadenze As Table.ITable = Cell.AddTable
      Dim rowScadenze As Table.IRow = TableScadenze.AddRow
      Dim cellScadenze As Table.ICell = rowScadenze.AddCell
      Dim textScadenze As Text.IText
      cellScadenze.Paddings.Vertical = 1
      cellScadenze.Paddings.Horizontal = 1
      cellScadenze.Width = New RelativeWidth(100)
      textScadenze = cellScadenze.AddText
      textScadenze.Alignment.Horizontal = Alignment.Left
      textScadenze.Style = stylePrezzo
      If Language.ContainsKey("htpdoc_scadenze") Then
        textScadenze.AddContent(Language("htpdoc_scadenze"))
      Else
        textScadenze.AddContent("scadenze")
      End If

      'SCADENZE
      Dim FMP As New PWKernel.FunzioniModalitaPagamento(Login)

      Dim NumeroColonne As Integer = 1

      ' Installments are laid out column first in a three-by-three grid: row 1 holds items 1, 4
      ' and 7, row 2 holds 2, 5 and 8, and row 3 holds 3, 6 and 9. Missing slots get a space, and
      ' items after the ninth are not shown. Example: five installments give the rows (1, 4,
      ' blank), (2, 5, blank) and (3, blank, blank).
      If TestataFattura.Chiave > 0 Then
        ' Stored installments are used whenever any exist; otherwise the Else branch computes them
        ' from the payment mode.
        Dim Scadenze As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
        If Scadenze IsNot Nothing AndAlso Scadenze.Count > 0 Then
          If Scadenze.Count >= 1 Then

            rowScadenze = TableScadenze.AddRow
            cellScadenze = rowScadenze.AddCell

            cellScadenze.Paddings.Vertical = 1
            cellScadenze.Paddings.Horizontal = 1
            ' Cells in the first row are 34 wide and cells in the second and third rows are 33.
            cellScadenze.Width = New RelativeWidth(34)

            textScadenze = cellScadenze.AddText
            textScadenze.Alignment.Horizontal = Alignment.Left
            textScadenze.Style = styleNoteIva

            Dim ScadenzaFattura As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = Scadenze.Item(0)
            ' A negative amount is printed as its absolute value, so -150 shows as 150.00; the
            ' other stored slots follow the same rule.
            If ScadenzaFattura.Importo < 0 Then
              textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-ScadenzaFattura.Importo).ToString("N"))
            Else
              textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ScadenzaFattura.Importo.ToString("N"))
            End If

            'SCADENZA 4
            If Scadenze.Count >= 4 Then
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(34)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva

              ScadenzaFattura = Scadenze.Item(3)
              If ScadenzaFattura.Importo < 0 Then
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-ScadenzaFattura.Importo).ToString("N"))
              Else
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ScadenzaFattura.Importo.ToString("N"))
              End If
            Else
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(34)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva
              textScadenze.AddContent(" ")
            End If

            'SCADENZA 7
            If Scadenze.Count >= 7 Then
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(34)

              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva

              ScadenzaFattura = Scadenze.Item(6)
              If ScadenzaFattura.Importo < 0 Then
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-ScadenzaFattura.Importo).ToString("N"))
              Else
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ScadenzaFattura.Importo.ToString("N"))
              End If
            Else
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(34)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva
              textScadenze.AddContent(" ")
            End If

          End If

          'SCADENZE 2
          If Scadenze.Count >= 2 Then

            ' The second row starts with item 2, then takes items 5 and 8 when the list is long
            ' enough.
            rowScadenze = TableScadenze.AddRow
            cellScadenze = rowScadenze.AddCell

            cellScadenze.Paddings.Vertical = 1
            cellScadenze.Paddings.Horizontal = 1
            cellScadenze.Width = New RelativeWidth(33)
            textScadenze = cellScadenze.AddText
            textScadenze.Alignment.Horizontal = Alignment.Left
            textScadenze.Style = styleNoteIva

            Dim ScadenzaFattura As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = Scadenze.Item(1)
            If ScadenzaFattura.Importo < 0 Then
              textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-ScadenzaFattura.Importo).ToString("N"))
            Else
              textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ScadenzaFattura.Importo.ToString("N"))
            End If

            'SCADENZA 5
            If Scadenze.Count >= 5 Then
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(33)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva

              ScadenzaFattura = Scadenze.Item(4)
              If ScadenzaFattura.Importo < 0 Then
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-ScadenzaFattura.Importo).ToString("N"))
              Else
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ScadenzaFattura.Importo.ToString("N"))
              End If
            Else
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(33)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva
              textScadenze.AddContent(" ")
            End If

            'SCADENZA 8
            If Scadenze.Count >= 8 Then
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(33)

              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva

              ScadenzaFattura = Scadenze.Item(7)
              If ScadenzaFattura.Importo < 0 Then
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-ScadenzaFattura.Importo).ToString("N"))
              Else
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ScadenzaFattura.Importo.ToString("N"))
              End If
            Else
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(33)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva
              textScadenze.AddContent(" ")
            End If
          End If

          'SCADENZE 3
          If Scadenze.Count >= 3 Then

            ' The third row starts with item 3, then takes items 6 and 9 when the list is long
            ' enough.
            rowScadenze = TableScadenze.AddRow
            cellScadenze = rowScadenze.AddCell

            cellScadenze.Paddings.Vertical = 1
            cellScadenze.Paddings.Horizontal = 1
            cellScadenze.Width = New RelativeWidth(33)
            textScadenze = cellScadenze.AddText
            textScadenze.Alignment.Horizontal = Alignment.Left
            textScadenze.Style = styleNoteIva

            Dim ScadenzaFattura As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = Scadenze.Item(2)
            If ScadenzaFattura.Importo < 0 Then
              textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-ScadenzaFattura.Importo).ToString("N"))
            Else
              textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ScadenzaFattura.Importo.ToString("N"))
            End If

            'SCADENZA 6
            If Scadenze.Count >= 6 Then
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(33)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva

              ScadenzaFattura = Scadenze.Item(5)
              If ScadenzaFattura.Importo < 0 Then
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-ScadenzaFattura.Importo).ToString("N"))
              Else
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ScadenzaFattura.Importo.ToString("N"))
              End If
            Else
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(33)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva
              textScadenze.AddContent(" ")
            End If

            'SCADENZA 9 
            If Scadenze.Count >= 9 Then
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(33)

              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva

              ScadenzaFattura = Scadenze.Item(8)
              If ScadenzaFattura.Importo < 0 Then
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-ScadenzaFattura.Importo).ToString("N"))
              Else
                textScadenze.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ScadenzaFattura.Importo.ToString("N"))
              End If
            Else
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(33)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva
              textScadenze.AddContent(" ")
            End If
          End If
        Else
          ' The computation receives DataFattura, the payment mode, Totale minus TotaleAcconti,
          ' TotaleImposte, the holder's financial attributes and two zeros. For example, Totale
          ' 1000 with 200 already paid on account passes 800.
          Dim ListaScadenze As ArrayList = FMP.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TestataFattura.TotaleAcconti, TestataFattura.TotaleImposte, Intestatario.AttributiFinanziari, 0, 0)

          If ListaScadenze IsNot Nothing AndAlso ListaScadenze.Count > 0 Then
            'COLONNA 1
            If ListaScadenze.Count >= 1 Then

              'SCADENZA 1 COLONNA 1
              rowScadenze = TableScadenze.AddRow
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(34)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva

              Dim ScadenzaCliente As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaScadenze.Item(0)
              ' Computed installments show ValoreRata plus ValoreIva, for example 400 + 88 prints
              ' 488.00, and unlike stored ones they are not sign-flipped.
              textScadenze.AddContent(Date.ParseExact(ScadenzaCliente.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ScadenzaCliente.ValoreRata + ScadenzaCliente.ValoreIva).ToString("N"))


              'SCADENZA 4 COLONNA 1
              If ListaScadenze.Count >= 4 Then
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(34)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva

                ScadenzaCliente = ListaScadenze.Item(3)
                textScadenze.AddContent(Date.ParseExact(ScadenzaCliente.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ScadenzaCliente.ValoreRata + ScadenzaCliente.ValoreIva).ToString("N"))

              Else
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(34)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva
                textScadenze.AddContent(" ")
              End If


              'SCADENZA 7
              If ListaScadenze.Count >= 7 Then
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(34)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva

                ScadenzaCliente = ListaScadenze.Item(6)
                textScadenze.AddContent(Date.ParseExact(ScadenzaCliente.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ScadenzaCliente.ValoreRata + ScadenzaCliente.ValoreIva).ToString("N"))
              Else
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(34)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva
                textScadenze.AddContent(" ")
              End If
            End If


            ' Same column-first grid as the stored branch: this row holds items 2, 5 and 8, and
            ' the next holds 3, 6 and 9.
            If ListaScadenze.Count >= 2 Then

              'COLONNA 2
              rowScadenze = TableScadenze.AddRow
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(33)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva

              Dim ScadenzaCliente As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaScadenze.Item(1)
              textScadenze.AddContent(Date.ParseExact(ScadenzaCliente.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ScadenzaCliente.ValoreRata + ScadenzaCliente.ValoreIva).ToString("N"))


              'SCADENZA 5
              If ListaScadenze.Count >= 5 Then
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(33)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva

                ScadenzaCliente = ListaScadenze.Item(4)
                textScadenze.AddContent(Date.ParseExact(ScadenzaCliente.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ScadenzaCliente.ValoreRata + ScadenzaCliente.ValoreIva).ToString("N"))
              Else
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(33)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva
                textScadenze.AddContent(" ")
              End If

              'SCADENZA 8
              If ListaScadenze.Count >= 8 Then
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(33)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva

                ScadenzaCliente = ListaScadenze.Item(7)
                textScadenze.AddContent(Date.ParseExact(ScadenzaCliente.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ScadenzaCliente.ValoreRata + ScadenzaCliente.ValoreIva).ToString("N"))
              Else
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(33)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva
                textScadenze.AddContent(" ")
              End If
            End If

            'COLONNA 3
            If ListaScadenze.Count >= 3 Then
              rowScadenze = TableScadenze.AddRow
              cellScadenze = rowScadenze.AddCell

              cellScadenze.Paddings.Vertical = 1
              cellScadenze.Paddings.Horizontal = 1
              cellScadenze.Width = New RelativeWidth(33)
              textScadenze = cellScadenze.AddText
              textScadenze.Alignment.Horizontal = Alignment.Left
              textScadenze.Style = styleNoteIva

              Dim ScadenzaCliente As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaScadenze.Item(2)
              textScadenze.AddContent(Date.ParseExact(ScadenzaCliente.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ScadenzaCliente.ValoreRata + ScadenzaCliente.ValoreIva).ToString("N"))

              'SCADENZA 6
              If ListaScadenze.Count >= 6 Then
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(33)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva

                ScadenzaCliente = ListaScadenze.Item(5)
                textScadenze.AddContent(Date.ParseExact(ScadenzaCliente.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ScadenzaCliente.ValoreRata + ScadenzaCliente.ValoreIva).ToString("N"))
              Else
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(33)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva
                textScadenze.AddContent(" ")
              End If

              'SCADENZA 9
              If ListaScadenze.Count >= 9 Then
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(33)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva

                ScadenzaCliente = ListaScadenze.Item(8)
                textScadenze.AddContent(Date.ParseExact(ScadenzaCliente.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ScadenzaCliente.ValoreRata + ScadenzaCliente.ValoreIva).ToString("N"))
              Else
                cellScadenze = rowScadenze.AddCell

                cellScadenze.Paddings.Vertical = 1
                cellScadenze.Paddings.Horizontal = 1
                cellScadenze.Width = New RelativeWidth(33)
                textScadenze = cellScadenze.AddText
                textScadenze.Alignment.Horizontal = Alignment.Left
                textScadenze.Style = styleNoteIva
                textScadenze.AddContent(" ")
              End If
            End If


          End If

        End If

      End If

      ' Totals appear only when the invoice key is positive. Otherwise two empty cells of 10% and
      ' 15% keep the row at 100%.
      If TestataFattura.Chiave > 0 Then
        Cell = Row.AddCell
        Cell.Width = New RelativeWidth(25)
        Cell.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
        Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        Cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)

        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Top

        Dim TableTotali As Table.ITable = Cell.AddTable
        Dim rowTotali As Table.IRow
        Dim cellTotali As Table.ICell
        Dim timeTot As Text.IText

        'RITENUTE
        If TestataFattura.TotRitenuta <> 0 Then
          ' The withholding row is added only for a non-zero TotRitenuta and shows the currency
          ' code followed by the amount with two decimals.
          rowTotali = TableTotali.AddRow
          cellTotali = rowTotali.AddCell
          cellTotali.Paddings.Vertical = 1
          cellTotali.Paddings.Horizontal = 1
          cellTotali.Width = New RelativeWidth(40)
          timeTot = cellTotali.AddText
          timeTot.Style = styleStandardBold
          timeTot.Alignment.Horizontal = Alignment.Right
          If Language.ContainsKey("htpdoc_totaleritenute") Then
            timeTot.AddContent(Language("htpdoc_totaleritenute"))
          Else
            timeTot.AddContent("htpdoc_totaleritenute")
          End If
          timeTot.AddContent(": ")

          cellTotali = rowTotali.AddCell
          cellTotali.Paddings.Vertical = 3
          cellTotali.Paddings.Horizontal = 3
          cellTotali.Width = New RelativeWidth(60)
          timeTot = cellTotali.AddText
          timeTot.Style = styleStandard
          timeTot.Alignment.Horizontal = Alignment.Right
          timeTot.AddContent(TestataFattura.Valuta & " " & TestataFattura.TotRitenuta.ToString("N2"))
        End If

        'TOTALE
        rowTotali = TableTotali.AddRow
        cellTotali = rowTotali.AddCell
        cellTotali.Width = New RelativeWidth(40)
        cellTotali.Paddings.Vertical = 3
        cellTotali.Paddings.Horizontal = 3
        cellTotali.Alignment.Vertical = Alignment.Top
        timeTot = cellTotali.AddText
        timeTot.Alignment.Horizontal = Alignment.Right
        timeTot.Style = styleStandardBold
        If Language.ContainsKey("totale") Then
          timeTot.AddContent(Language("totale"))
        Else
          timeTot.AddContent("totale")
        End If
        timeTot.AddContent(": ")
        cellTotali = rowTotali.AddCell
        cellTotali.Width = New RelativeWidth(60)
        cellTotali.Paddings.Vertical = 3
        cellTotali.Paddings.Horizontal = 3
        cellTotali.Alignment.Vertical = Alignment.Top
        timeTot = cellTotali.AddText
        timeTot.Alignment.Horizontal = Alignment.Right
        timeTot.Style = styleStandard
        ' Grand total = Totale + TotaleImposte - TotRitenuta, printed after the currency code with
        ' two decimals. For example, 1000 + 220 - 200 prints 1020 with two decimals in the current
        ' culture's format.
        timeTot.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.TotRitenuta).ToString("N2"))

      Else 'SE * NON * SCRIVE TOTALE IMPONIBILE (SONO IN PREFATTURA)

        ' Filler cells of 10% (bold) and 15% (centred), each holding a single space, take the
        ' place of the totals box.
        Cell = Row.AddCell
        Cell.Width = New RelativeWidth(10)
        Cell.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
        Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
        Cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)

        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Top
        Dim timeTot As Text.IText = Cell.AddText
        timeTot.Alignment.Horizontal = Alignment.Right
        timeTot.Style = styleStandardBold
        timeTot.AddContent(" ")

        Cell = Row.AddCell
        Cell.Width = New RelativeWidth(15)
        Cell.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
        Cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)

        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Top

        timeTot = Cell.AddText
        timeTot.Alignment.Horizontal = Alignment.Center
        timeTot.Style = styleStandard
        timeTot.AddContent(" ")
      End If

    Catch ex As Exception
      ' Logged and not rethrown, so a footer failure leaves a partial totals row in a document
      ' that is still published.
      Utility.LogRecord(ex, Login.Utente)
    End Try

  End Sub
#End Region

#End Region

#End Region

End Class
