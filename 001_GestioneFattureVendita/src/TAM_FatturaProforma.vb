' Builds a proforma sales invoice as a PDF with the Siberix report library and returns the file
' path encoded by Utility.CryptData, or an empty string on failure. GeneraStampa opens the company
' and system ODBC connections, loads the invoice header and the holder, and picks the label
' dictionary stored in the Language field. It then hands everything to PDF, which sets up the
' page, the shared header, the page-numbering footer and the body. The body is one table filled
' from top to bottom: holder and document data, item rows with their notes and components, advance
' payments, then the VAT summary, payment schedule, grand total and bank details. The Hashtable of
' taxable amounts per VAT code is filled while the item rows are drawn and read afterwards by the
' totals, so that order must be kept. Every drawing method catches and logs its own exceptions, so
' a failure leaves its part of the page incomplete without stopping the file from being published.
Imports PWKernel
Imports TelnoVan
Imports Siberix.Graphics
Imports Siberix.Report


''' <summary>
''' Each instance is bound to one login through the constructor. The Language field is replaced by
''' every GeneraStampa call and read by the private drawing methods during that call.
''' </summary>
Public Class TAM_FatturaProforma

#Region "Dichiarazioni"
  ''' <summary>
  ''' Login data passed to every helper object. GeneraStampa reads both connection strings from it,
  ''' Utente goes to every LogRecord call, and Lingua selects the product descriptions printed on
  ''' item and component rows.
  ''' </summary>
  Dim Login As TelnoVan.TelnoVan.StrutturaLogin
  ''' <summary>
  ''' Shared helper for dictionaries, the output folder, the encoded return value, code-table
  ''' lookups such as GetCodeValue, and logging.
  ''' </summary>
  Dim Utility As TelnoVan.TelnoVan
  ''' <summary>
  ''' Labels for the whole report. They are set in GeneraStampa before PDF runs, and the private
  ''' drawing methods are reached only from there. Item lookups on a missing key throw
  ''' KeyNotFoundException; the surrounding method's catch logs it and the rest of that block is not
  ''' built. Only the title and total labels are checked with ContainsKey first.
  ''' </summary>
  Dim Language As Dictionary(Of String, String)
  ''' <summary>
  ''' Dictionary location passed to Utility.GetDictionary together with the two-letter language
  ''' code; it is set once in the constructor.
  ''' </summary>
  Dim IndirizzoDictionary As String
  Dim FunzioniFattureProforma As PWKernel.FunzioniFattureProforma
  Dim FunzioniElementi As PWKernel.FunzioniElementi
#End Region

#Region "Metodi"

  ''' <summary>
  ''' Stores the login and builds the utility, invoice and element helpers from it. No connection is
  ''' opened here; each GeneraStampa call opens and closes its own.
  ''' </summary>
  Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
    Login = LoginValue
    Utility = New TelnoVan.TelnoVan(Login)
    IndirizzoDictionary = IndirizzoDictionaryValue
    FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Login)
    FunzioniElementi = New PWKernel.FunzioniElementi(Login)
  End Sub

  ''' <summary>
  ''' Produces the PDF for the proforma invoice with key ChiaveFattura and returns CryptData of its
  ''' full path. Exceptions raised directly in this method are logged and turn the result into an
  ''' empty string: a connection that will not open, a header with Chiave &lt;= 0, or a failed
  ''' Publish. Exceptions inside the drawing methods are logged there and never reach this catch, so
  ''' a partly drawn report is still published and its path returned.
  ''' </summary>
  Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
    Dim ConnectionString As String
    Dim DBData As New Odbc.OdbcConnection
    Dim DBsys As New Odbc.OdbcConnection
    Dim TestataFattura As New PWKernel.FunzioniFattureProforma.TestataFatturaProforma
    Dim Intestatario As FunzioniElementi.AnagraficaElementi
    Dim Report As Siberix.Report.Report
    Dim NomeFile As String
    Dim PercorsoFile As String
    Try
      'DBData ('azienda x')
      ConnectionString = Login.DBAziendaString
      ' The company connection carries every invoice, element, code-table, advance and schedule
      ' query below.
      DBData.ConnectionString = ConnectionString
      DBData.Open()
      'DBsys
      ConnectionString = Login.DBString
      ' The system connection is used only by the shared page header that PDF draws.
      DBsys.ConnectionString = ConnectionString
      DBsys.Open()

      'Recupero testata fattura
      TestataFattura = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, ChiaveFattura)
      ' A key of zero or less counts as not found. The message carries the requested key, so key
      ' 57 gives er_RecuperaTestataFatturaProforma_57, and the catch below logs it and returns an
      ' empty string.
      If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma_" & ChiaveFattura)

      'Recupero anagrafica elementi
      Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale)
      ' Nazione 0 or 82 selects the "it" dictionary and every other value selects "en". The choice
      ' affects only dictionary labels: product descriptions follow Login.Lingua, and the
      ' advance-payment text stays in its fixed wording.
      If Intestatario.Nazione = 0 OrElse Intestatario.Nazione = 82 Then
        'Italia
        Language = Utility.GetDictionary("it", IndirizzoDictionary)
      Else
        'Estero
        Language = Utility.GetDictionary("en", IndirizzoDictionary)
      End If

      ' The name is built from the raw number and date text of the header, so number 15 with date
      ' text D gives FTV_15_D.pdf. Printing the same invoice again yields the same name and path.
      NomeFile = "FTV_" & TestataFattura.NumeroFattura & "_" & TestataFattura.DataFattura & ".pdf"
      ' The name is appended to the folder path exactly as returned; no separator is added here.
      PercorsoFile = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Folder) & NomeFile

      ' A fresh report is created for every call. PDF fills it in place, and Publish below writes
      ' the file only after all parts have been added.
      Report = New Siberix.Report.Report

      'Funzione che genera il contenuto del report
      PDF(DBData, DBsys, Report, TestataFattura, Intestatario)

      'Setta il tipo di file
      Report.Publish(PercorsoFile, FileFormat.PDF)

      ' Both connections are closed before returning on success. The Finally block repeats the
      ' close only for connections still open, which covers the exception path.
      DBData.Close()
      DBsys.Close()
      ' The caller receives the path as encoded by CryptData, not the plain path.
      Return Utility.CryptData(PercorsoFile)
    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
      ' An empty string is the failure signal; the log record holds the cause.
      Return ""
    Finally
      ' Checking State avoids closing twice and covers every exit, including the Throw above and a
      ' failed Open of the second connection.
      If DBData.State <> ConnectionState.Closed Then DBData.Close()
      If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
    End Try

  End Function

  ''' <summary>
  ''' Crea le sezioni e sviluppa il contenuto del report
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef DBsys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
    Dim Section As Siberix.Report.Section.ISection
    Dim Container As Siberix.Report.IContainer
    Dim Rep As PWKernel.Report

    Try
      ' A single section holds the whole document, so the A4 portrait settings below apply to all
      ' its pages.
      Section = Report.AddSection 'Aggiunge una nuova sezione al report

      'Imposto le carta a A4
      Section.PageSize = PageSizes.A4
      Section.PageOrientation = PageOrientation.Portrait

      'Creo l'header e il footer standard
      Rep = New PWKernel.Report(Login)
      ' The standard page header comes from PWKernel.Report using DBsys, which is the only use of
      ' that connection.
      Rep.TAM_Header_V(Section, DBsys, "")

      'Creo il footer specifico
      Call PDF_Footer(Section)

      'Creo il body specifico del pdf
      Container = Section.AddContainer("ContainerDati")
      ' The body goes into a named container after the header and footer are set. The holder
      ' loaded in GeneraStampa is passed on for the payment schedule in the totals.
      Call PDF_Body(DBData, Container, TestataFattura, Intestatario)

    Catch ex As Exception
      ' Only exceptions raised in this method itself arrive here, because the footer and body log
      ' their own.
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Crea il footer
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
    ' Adds a footer that repeats on every page at height 20, then attaches page numbering to the
    ' section; the footer gets no other content.
    Dim Style As Siberix.Report.Text.Style
    Dim Footer As Siberix.Report.Section.IFooter
    Dim PageNumbering As Siberix.Report.Section.PageNumbering
    Try

      Style = New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
      Footer = Section.AddFooter()
      Footer.Repeat = True
      Footer.Height = 20

      PageNumbering = New Siberix.Report.Section.PageNumbering()
      ' The template joins two dictionary labels around the placeholders {0} and {1}, which the
      ' page numbering fills in. If either label is missing, Item throws and the section is left
      ' without numbering.
      PageNumbering.Template = Language.Item("dallevan_pagina") & " {0} " & Language.Item("dallevan_di") & " {1}"

      PageNumbering.Style = Style
      ' Numbering text is shifted 3 units up. SkipFirst set to False keeps the number on the first
      ' page as well.
      PageNumbering.OffsetY = -3
      PageNumbering.Continue = False
      PageNumbering.SkipFirst = False
      Section.PageNumbering = PageNumbering

    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Crea il body
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
    Dim Table As Siberix.Report.Table.ITable
    Dim ListaImponibili As Hashtable
    Try
      ' The outer table spans the whole container; its margins of 20 on top and sides and 5 at the
      ' bottom frame every block added below.
      Table = Container.AddTable
      Table.Width = New RelativeWidth(100)

      Table.Spacings.Top = 20
      Table.Spacings.Right = 20
      Table.Spacings.Left = 20
      Table.Spacings.Bottom = 5

      'Creo la parte iniziale del body che riguarda i dati
      ListaImponibili = New Hashtable
      ' ListaImponibili starts empty and is filled by the item rows drawn beneath PDF_Body_Dati.
      ' It must be complete before the footer call below reads it; otherwise the VAT summary is
      ' empty and the grand total has no VAT added.
      Call PDF_Body_Dati(DBData, Table, TestataFattura, ListaImponibili)

      'Creo la parte del body che riguarda il footer della tabella
      Call PDF_Body_TabellaFooter(DBData, Table, TestataFattura, ListaImponibili, Intestatario)


    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub




  '######################
  '### DATI DELLE FATTURA
  '######################
  ''' <summary>
  ''' Crea la parte iniziale del body che riguarda i dati
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection,
                            ByVal TablePrincipale As Siberix.Report.Table.ITable,
                            ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma,
                            ByRef ListaImponibili As Hashtable)
    Dim Row As Siberix.Report.Table.IRow
    Dim Cella As Siberix.Report.Table.ICell
    Dim TableInterno As Siberix.Report.Table.ITable
    Try
      ' One row and cell of the outer table hold an inner table. The document header becomes that
      ' table's repeating header, and the item block is added to it as a row, so the holder data
      ' appears above the items on every page.
      Row = TablePrincipale.AddRow()
      Cella = Row.AddCell

      TableInterno = Cella.AddTable
      ' Zero spacing lets the inner blocks touch the outer table's margins.
      TableInterno.Spacings.All = 0

      'Funzione che crea l'intestazione del pdf
      If (FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Tutti, False, True, False, False, False).Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
      ' The header comes first because it creates TableInterno's repeating header, and the item
      ' rows added next sit beneath it.
      Call PDF_Body_Dati_Intestazione(DBData, TableInterno, TestataFattura)

      'Funzione che crea tutte le righe di testa del documento
      Call PDF_Body_Dati_RigheDoc(DBData, TableInterno, TestataFattura, ListaImponibili)

    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub
  ''' <summary>
  ''' Crea l'intestazione del pdf
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As Odbc.OdbcConnection,
                            ByRef TablePrincipale As Siberix.Report.Table.ITable,
                            ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma)

    Dim StyleIntestazioneDoc As Siberix.Report.Text.Style
    Dim StyleIntestazioneCliente As Siberix.Report.Text.Style
    Dim StyleIntestazione As Siberix.Report.Text.Style
    Dim StyleIntestazioneSmall As Siberix.Report.Text.Style
    Dim Header As Siberix.Report.Table.IHeader
    Dim Row As Siberix.Report.Table.IRow
    Dim CellHeader As Siberix.Report.Table.ICell
    Dim Cell As Siberix.Report.Table.ICell
    Dim Text As Siberix.Report.Text.IText
    Dim TableIntestazione As Siberix.Report.Table.ITable
    Dim IndirizzoSpedizione As String
    Try

      ' The title uses a 9 pt bold style, the values an 8 pt regular one and the small box labels
      ' a 5 pt one.
      StyleIntestazioneDoc = New Siberix.Report.Text.Style(New Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
      StyleIntestazioneCliente = New Siberix.Report.Text.Style(New Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
      StyleIntestazione = New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
      StyleIntestazioneSmall = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Brushes.Black)

      Header = TablePrincipale.Header()
      ' Repeat makes this whole block (title, addresses and document data) reappear at the top of
      ' each page the table spans.
      Header.Repeat = True

      'Riga di intestazione 
      CellHeader = Header.AddCell()
      ' One header cell hosts two stacked tables: this one with the title and the address boxes,
      ' and a second one added below for the document data.
      TableIntestazione = CellHeader.AddTable()
      Row = TableIntestazione.AddRow()

      Cell = Row.AddCell
      ' The title takes 40 of the relative width and the address box the remaining 60.
      Cell.Width = New RelativeWidth(40)
      Cell.Paddings.Top = 8
      Cell.Paddings.Left = 3
      Cell.Alignment.Vertical = Alignment.Middle
      Text = Cell.AddText()
      Text.Spacings.Bottom = 3
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneDoc
      ' This label is checked before use and has a fixed fallback. The other labels in this method
      ' are read directly and throw when missing.
      If Language.ContainsKey("htpdoc_fatturaproforma") Then
        Text.AddContent(Language.Item("htpdoc_fatturaproforma"))
      Else
        Text.AddContent("FATTURA PROFORMA")
      End If


      Cell = Row.AddCell
      Cell.Width = New RelativeWidth(60)

      Dim Tabella As Siberix.Report.Table.ITable
      Dim Riga As Siberix.Report.Table.IRow
      Dim Cella As Siberix.Report.Table.ICell


      ' The address box is a two-by-two table with 50/50 columns: labels in the first row, address
      ' text in the second. Left, right and top borders outline it.
      Tabella = Cell.AddTable
      Riga = Tabella.AddRow
      Cella = Riga.AddCell
      Cella.Paddings.Vertical = 2
      Cella.Paddings.Horizontal = 3
      Cella.Borders.Left = New Border(Pens.Black)
      Cella.Borders.Right = New Border(Pens.Black)
      Cella.Borders.Top = New Border(Pens.Black)
      Cella.Width = New RelativeWidth(50)
      Text = Cella.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_intestatario"))

      Cella = Riga.AddCell
      Cella.Paddings.Vertical = 2
      Cella.Paddings.Horizontal = 3
      Cella.Width = New RelativeWidth(50)
      Cella.Borders.Right = New Border(Pens.Black)
      Cella.Borders.Top = New Border(Pens.Black)
      Text = Cella.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_indirizzoalternativo"))

      Riga = Tabella.AddRow
      Cella = Riga.AddCell
      Cella.Paddings.Vertical = 2
      Cella.Paddings.Horizontal = 5
      Cella.Width = New RelativeWidth(50)
      Cella.Borders.Right = New Border(Pens.Black)
      Cella.Borders.Left = New Border(Pens.Black)

      Text = Cella.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazione

      Dim Elemento As FunzioniElementi.AnagraficaElementi
      Dim IndirizzoAnagrafica As String
      ' This repeats the lookup done in PDF_Body_Dati to get the record with its address list. A
      ' blank code throws, and nothing after this point in the header is drawn.
      Elemento = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Tutti, False, True, False, False, False)
      If (Elemento.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

      ' Only the first address in the list is used. With an empty list Indirizzo stays Nothing,
      ' and every later read of it is guarded by a Count check.
      Dim Indirizzo As FunzioniElementi.AnagraficaIndirizzo = If(Elemento.Indirizzi.Count > 0, Elemento.Indirizzi(0), Nothing)
      If Elemento.Indirizzi.Count > 0 Then
        ' The block has four lines: company name, street and number, postal code with town and
        ' province, and the country description looked up in an_nazioni by the address's Nazione
        ' code.
        IndirizzoAnagrafica = Elemento.RagioneSociale & Environment.NewLine &
              Indirizzo.Via & ", " & Indirizzo.Civico & Environment.NewLine &
              Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia & Environment.NewLine &
              Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE")
      Else
        ' Without any address only the company name is printed.
        IndirizzoAnagrafica = Elemento.RagioneSociale
      End If
      Text.AddContent(IndirizzoAnagrafica)

      'Creo indirizzo di spedizione
      Cella = Riga.AddCell
      Cella.Paddings.Vertical = 2
      Cella.Paddings.Horizontal = 5
      Cella.Width = New RelativeWidth(50)
      Cella.Borders.Right = New Border(Pens.Black)

      Text = Cella.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazione
      ' The alternative address is used only when its text is non-blank and parses to a positive
      ' integer: "0" falls through to the first address, "12" loads address 12. Text that is not a
      ' number makes Integer.Parse throw, which ends the header here, so the document data boxes
      ' below are not drawn.
      If (TestataFattura.IndirizzoAlternativo & "").Trim <> "" AndAlso Integer.Parse(TestataFattura.IndirizzoAlternativo & "") > 0 Then
        'Se presenta un indirizzo alternativo prevalente su quello dell'anagrafica
        Dim Indirizzofatt As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoAlternativo)
        ' Uses the same four-line layout as the holder block, with the holder's company name on
        ' top, because the alternative address record is printed without its own name.
        IndirizzoSpedizione = Elemento.RagioneSociale & Environment.NewLine &
                    Indirizzofatt.Via & ", " & Indirizzofatt.Civico & Environment.NewLine &
                    Indirizzofatt.CAP & " " & Indirizzofatt.Localita & " " & Indirizzofatt.Provincia & Environment.NewLine &
                    Utility.GetCodeValue(DBData, "an_nazioni", Indirizzofatt.Nazione, "CODICE", "DESCRIZIONE")
        Text.AddContent(IndirizzoSpedizione)
      ElseIf Elemento.Indirizzi.Count > 0 Then
        'Viene messo l'indirizzo principale dell'anagrafica
        IndirizzoSpedizione = Indirizzo.Via & ", " & Indirizzo.Civico & Environment.NewLine &
                Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia & Environment.NewLine &
                Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE")
        ' The fallback repeats the first holder address without the company name line.
        Text.AddContent(IndirizzoSpedizione)
      Else
        ' With no alternative and no address, the shipping box is left empty.
        Text.AddContent("")
      End If


      'Creo le 2 righe che contengono i dati anagrafici del documento
      '1*
      TableIntestazione = CellHeader.AddTable()
      ' A second table in the same header cell is stacked under the address block. Rows come in
      ' pairs: a label row with top borders, then a value row. Each pair's widths add up to 100
      ' (18+22+30+30, then 40+30+30, then 10+10+20+30+10+20).
      Row = TableIntestazione.AddRow()
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(18)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Cell.Borders.Left = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_cliente"))

      Cell = Row.AddCell()
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(22)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_causale"))

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(30)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_numerofattura"))

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(30)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_datafattura"))

      '2*
      Row = TableIntestazione.AddRow()
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(18)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Left = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazione
      ' The client cell prints the holder key exactly as stored on the header.
      Text.AddContent(TestataFattura.IntestatarioOriginale)

      Cell = Row.AddCell()
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(22)
      Cell.Borders.Right = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazione
      ' The causal description is looked up in an_causaliven only for a non-blank code; a blank
      ' code leaves the cell without text.
      If (TestataFattura.Causale & "").Trim <> "" Then
        Text.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True) & "")
      End If


      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(30)
      Cell.Borders.Right = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazione
      Text.AddContent(TestataFattura.NumeroFattura)

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(30)
      Cell.Borders.Right = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazione
      ' The date is stored as yyyyMMdd text and shown as dd/MM/yyyy. A value that Utility.IsDate
      ' rejects prints a single space instead.
      If Utility.IsDate(TestataFattura.DataFattura) Then
        Text.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
      Else
        Text.AddContent(" ")
      End If

      '3*
      Row = TableIntestazione.AddRow()
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(40)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Cell.Borders.Left = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_modalitapagamento"))

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(30)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_modalitaconsegna"))

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(30)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_modalitaspedizione"))

      '4*
      Row = TableIntestazione.AddRow()
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(40)
      ' This value row closes the box with bottom borders, matching the top borders of the label
      ' row above.
      Cell.Borders.Bottom = New Border(Pens.Black)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Left = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazione
      ' Payment, delivery and shipping modes follow the same rule: a blank code prints a space;
      ' otherwise the DESCRIZIONE of the code is read from its own table (an_modpag, an_modcons,
      ' an_modsped).
      If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
        Text.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "")
      Else
        Text.AddContent(" ")
      End If

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(30)
      Cell.Borders.Bottom = New Border(Pens.Black)
      Cell.Borders.Right = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazione
      If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
        Text.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True) & "")
      Else
        Text.AddContent(" ")
      End If

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(30)
      Cell.Borders.Bottom = New Border(Pens.Black)
      Cell.Borders.Right = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazione
      If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
        Text.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True) & "")
      Else
        Text.AddContent(" ")
      End If
      
      '5*
      Row = TableIntestazione.AddRow()
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(10)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Cell.Borders.Left = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_peso"))

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(10)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_colli"))

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(20)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_vettore"))

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(30)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_aspettobeni"))

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(10)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_piva"))

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(20)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Borders.Top = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazioneSmall
      Text.AddContent(Language.Item("dallevan_codfis"))

      '6*
      Row = TableIntestazione.AddRow()
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(10)
      Cell.Borders.Left = New Border(Pens.Black)
      Cell.Borders.Bottom = New Border(Pens.Black)
      Cell.Borders.Right = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = StyleIntestazione
      ' Net weight shows two decimals and a fixed KG suffix, so 12.5 prints 12.50 KG where the
      ' culture uses a decimal point.
      Text.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(10)
      Cell.Borders.Bottom = New Border(Pens.Black)
      Cell.Borders.Right = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = StyleIntestazione
      ' Colli is text parsed as Decimal and shown with two decimals, so "3" prints 3.00. Text that
      ' does not parse throws, and the remaining cells of this row are not drawn.
      Text.AddContent(Decimal.Parse(TestataFattura.Colli).ToString("N2"))

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(20)
      Cell.Borders.Bottom = New Border(Pens.Black)
      Cell.Borders.Right = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Right
      Text.Style = StyleIntestazione
      ' The carrier cell always holds a single space.
      Text.AddContent(" ")

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(30)
      Cell.Borders.Bottom = New Border(Pens.Black)
      Cell.Borders.Right = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleIntestazione
      ' Two appearance codes share one cell, separated by a line break. The break is added even
      ' when either code is blank.
      If (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim <> "" Then
        Text.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True) & "")
      End If
        Text.AddContent(Environment.NewLine)
      If (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim <> "" Then
        Text.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True) & "")
      End If

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(10)
      Cell.Borders.Bottom = New Border(Pens.Black)
      Cell.Borders.Right = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Center
      Text.Style = StyleIntestazione
      ' The VAT number and the tax code are hidden when empty or equal to "0".
      If Elemento.PartitaIVA.ToString <> "" AndAlso Elemento.PartitaIVA.ToString <> "0" Then
        Text.AddContent(Elemento.PartitaIVA)
      Else
        Text.AddContent(" ")
      End If

      Cell = Row.AddCell
      Cell.Paddings.Vertical = 2
      Cell.Paddings.Horizontal = 3
      Cell.Width = New RelativeWidth(20)
      Cell.Borders.Bottom = New Border(Pens.Black)
      Cell.Borders.Right = New Border(Pens.Black)
      Text = Cell.AddText()
      Text.Alignment.Horizontal = Alignment.Center
      Text.Style = StyleIntestazione
      If Elemento.CodiceFiscale.ToString <> "" AndAlso Elemento.CodiceFiscale.ToString <> "0" Then
        Text.AddContent(Elemento.CodiceFiscale)
      Else
        Text.AddContent(" ")
      End If

    Catch ex As Exception
      ' Any failure above is logged, and the header stays as far as it was built.
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub
  ''' <summary>
  ''' Crea tutte le righe di testa del documento
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As Odbc.OdbcConnection,
                                     ByVal TablePrincipale As Siberix.Report.Table.ITable,
                                     ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma,
                                     ByRef ListaImponibili As Hashtable)
    Dim Row As Siberix.Report.Table.IRow
    Dim Cella As Siberix.Report.Table.ICell
    Dim TableInterno As Siberix.Report.Table.ITable
    Try
      ' The item rows live in their own inner table, in a new row of TableInterno, with a top
      ' border separating them from the header.
      Row = TablePrincipale.AddRow()
      Cella = Row.AddCell

      ' The calls below run in a fixed order: column header, data rows, divider, then a closing
      ' row. The closing row must come last so that its bottom borders end the grid.
      TableInterno = Cella.AddTable
      TableInterno.Spacings.Vertical = 3
      TableInterno.Borders.Top = New Border(Pens.Black)

      'Funzione che crea l'intesta delle righe
      Call PDF_Body_Dati_RigheDoc_Header(TableInterno)

      'Funzione che crea tutte le righe del documento
      Call PDF_Body_DatiDoc_RigheDoc_Dati(DBData, TableInterno, TestataFattura, ListaImponibili)

      'Funzione che crea le'divider delle righe'
      Call PDF_Body_DatiDoc_Divider(DBData, TableInterno, TestataFattura)


      'Metto il bordo finale alle righe
      Row = TableInterno.AddRow
      ' The closing row uses the same seven widths as the column header (50, 5, 10, 10, 10, 10,
      ' 5), so its side and bottom borders line up with every row above.
      Cella = Row.AddCell
      Cella.Width = New RelativeWidth(50)
      Cella.Borders.Right = New Border(Pens.Black)
      Cella.Borders.Left = New Border(Pens.Black)
      Cella.Borders.Bottom = New Border(Pens.Black)
      ' The first cell carries a group at relative height 100 with a stretcher inside. The row has
      ' no text, only the borders that close the columns.
      Dim Group As Siberix.Report.IGroup = Cella.AddGroup
      Group.Height = New RelativeHeight(100)
      Dim Striatore1 As Siberix.Report.IStretcher = Group.AddStretcher

      Cella = Row.AddCell
      Cella.Borders.Right = New Border(Pens.Black)
      Cella.Borders.Bottom = New Border(Pens.Black)
      Cella.Width = New RelativeWidth(5)
      Cella = Row.AddCell
      Cella.Borders.Right = New Border(Pens.Black)
      Cella.Borders.Bottom = New Border(Pens.Black)
      Cella.Width = New RelativeWidth(10)
      Cella = Row.AddCell
      Cella.Borders.Right = New Border(Pens.Black)
      Cella.Borders.Bottom = New Border(Pens.Black)
      Cella.Width = New RelativeWidth(10)
      Cella = Row.AddCell
      Cella.Borders.Right = New Border(Pens.Black)
      Cella.Borders.Bottom = New Border(Pens.Black)
      Cella.Width = New RelativeWidth(10)
      Cella = Row.AddCell
      Cella.Width = New RelativeWidth(10)
      Cella.Borders.Bottom = New Border(Pens.Black)
      Cella.Borders.Right = New Border(Pens.Black)
      Cella = Row.AddCell
      Cella.Width = New RelativeWidth(5)
      Cella.Borders.Bottom = New Border(Pens.Black)
      Cella.Borders.Right = New Border(Pens.Black)


    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub
  ''' <summary>
  ''' Funzione che crea l'intesta delle righe
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
    Dim StyleIntestazione As Siberix.Report.Text.Style
    Dim BackgroundColor As Siberix.Graphics.SolidColorBrush
    Dim Header As Siberix.Report.Table.IHeader
    Dim Cell As Siberix.Report.Table.ICell
    Dim Text As Siberix.Report.Text.IText
    Dim TableIntestazione As Siberix.Report.Table.ITable
    Dim Row As Siberix.Report.Table.IRow

    Try
      StyleIntestazione = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
      ' Every column header cell is filled with this brush, built from RGB 255, 205, 100.
      BackgroundColor = New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(255, 205, 100))

      ' The column header of the item table; Repeat puts it again above the item rows on each
      ' page.
      Header = TablePrincipale.Header()
      Header.Repeat = True

      'Riga di intestazione 
      Cell = Header.AddCell()
      TableIntestazione = Cell.AddTable()
      TableIntestazione.Spacings.All = 0

      Row = TableIntestazione.AddRow
      ' There are seven columns with widths 50, 5, 10, 10, 10, 10 and 5, adding up to 100. Every
      ' row builder for this table repeats these widths (notes, items, components, advances, the
      ' fixed line and the closing row) so the vertical borders line up. Changing one width means
      ' changing it in all of them.
      Cell = Row.AddCell() : Cell.Background.Brush = BackgroundColor : Cell.Width = New RelativeWidth(50) : Cell.Borders.Right = New Border(Pens.Black) : Cell.Borders.Left = New Border(Pens.Black) : Cell.Borders.Bottom = New Border(Pens.Black) : Cell.Paddings.Vertical = 3 : Cell.Paddings.Horizontal = 3 : Cell.Alignment.Vertical = Alignment.Bottom
      Text = Cell.AddText : Text.Alignment.Horizontal = Alignment.Left : Text.Style = StyleIntestazione : Text.AddContent(Language.Item("dallevan_articolo"))
      Cell = Row.AddCell() : Cell.Background.Brush = BackgroundColor : Cell.Borders.Right = New Border(Pens.Black) : Cell.Borders.Bottom = New Border(Pens.Black) : Cell.Width = New RelativeWidth(5) : Cell.Paddings.Vertical = 3 : Cell.Paddings.Horizontal = 3 : Cell.Alignment.Vertical = Alignment.Bottom
      ' UM and Qt are fixed text; the other column titles come from the dictionary.
      Text = Cell.AddText : Text.Alignment.Horizontal = Alignment.Center : Text.Style = StyleIntestazione : Text.AddContent("UM")
      Cell = Row.AddCell() : Cell.Background.Brush = BackgroundColor : Cell.Borders.Right = New Border(Pens.Black) : Cell.Borders.Bottom = New Border(Pens.Black) : Cell.Width = New RelativeWidth(10) : Cell.Paddings.Vertical = 3 : Cell.Paddings.Horizontal = 3 : Cell.Alignment.Vertical = Alignment.Bottom
      Text = Cell.AddText : Text.Alignment.Horizontal = Alignment.Center : Text.Style = StyleIntestazione : Text.AddContent("Qt")
      Cell = Row.AddCell() : Cell.Background.Brush = BackgroundColor : Cell.Borders.Right = New Border(Pens.Black) : Cell.Borders.Bottom = New Border(Pens.Black) : Cell.Width = New RelativeWidth(10) : Cell.Paddings.Vertical = 3 : Cell.Paddings.Horizontal = 3 : Cell.Alignment.Vertical = Alignment.Bottom
      Text = Cell.AddText : Text.Alignment.Horizontal = Alignment.Center : Text.Style = StyleIntestazione : Text.AddContent(Language.Item("dallevan_prezzo"))
      Cell = Row.AddCell() : Cell.Background.Brush = BackgroundColor : Cell.Borders.Right = New Border(Pens.Black) : Cell.Borders.Bottom = New Border(Pens.Black) : Cell.Width = New RelativeWidth(10) : Cell.Paddings.Vertical = 3 : Cell.Paddings.Horizontal = 3 : Cell.Alignment.Vertical = Alignment.Bottom
      Text = Cell.AddText : Text.Alignment.Horizontal = Alignment.Center : Text.Style = StyleIntestazione : Text.AddContent(Language.Item("dallevan_sconti"))
      Cell = Row.AddCell() : Cell.Background.Brush = BackgroundColor : Cell.Borders.Bottom = New Border(Pens.Black) : Cell.Borders.Right = New Border(Pens.Black) : Cell.Width = New RelativeWidth(10) : Cell.Paddings.Vertical = 3 : Cell.Paddings.Horizontal = 3 : Cell.Alignment.Vertical = Alignment.Bottom
      Text = Cell.AddText : Text.Alignment.Horizontal = Alignment.Center : Text.Style = StyleIntestazione : Text.AddContent(Language.Item("dallevan_importo"))
      Cell = Row.AddCell() : Cell.Background.Brush = BackgroundColor : Cell.Borders.Bottom = New Border(Pens.Black) : Cell.Borders.Right = New Border(Pens.Black) : Cell.Width = New RelativeWidth(5) : Cell.Paddings.Vertical = 3 : Cell.Paddings.Horizontal = 3 : Cell.Alignment.Vertical = Alignment.Bottom
      Text = Cell.AddText : Text.Alignment.Horizontal = Alignment.Center : Text.Style = StyleIntestazione : Text.AddContent(Language.Item("dallevan_iva"))


      Header.Repeat = True
    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub
  ''' <summary>
  ''' Funzione che crea tutte le righe del documento
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection,
                                             ByRef Table As Siberix.Report.Table.ITable,
                                             ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma,
                                             ByRef ElencoImponibili As Hashtable)
    Try

      ' The product helper is created per call and used only to look up descriptions of standard
      ' rows.
      Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)

      Dim StyleDatiDocRow As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
      Dim Row As Siberix.Report.Table.IRow
      Dim Cell As Siberix.Report.Table.ICell
      Dim Text As Siberix.Report.Text.IText
      Dim DescrizioneRiga As String



      'Stampa delle note di intestazione 
      Dim Notes As ArrayList = FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Tutte, PWKernel.FunzioniCommenti.NoteDaRecuperare.Utente)
      ' Notes are loaded once and scanned twice. Here, notes with POSIZIONE "TESTATA" print above
      ' the item rows; after the rows, notes with "FONDO" print below them. Both require FATTURA
      ' equal to "true", compared after Trim and case-sensitively.
      For Each Nota As PWKernel.FunzioniCommenti.Nota In Notes
        If (Nota.CampiCodice.Item("POSIZIONE") & "").Trim = "TESTATA" AndAlso (Nota.CampiCodice.Item("FATTURA") & "").Trim = "true" Then
          ' The note text fills the description column. The six other cells are empty but
          ' bordered, so the column lines stay continuous.
          Row = Table.AddRow
          Cell = Row.AddCell
          Cell.Width = New RelativeWidth(50)
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Borders.Left = New Border(Pens.Black)
          Cell.Paddings.Vertical = 3
          Cell.Paddings.Horizontal = 3
          Cell.Alignment.Vertical = Alignment.Bottom
          Text = Cell.AddText
          Text.Alignment.Horizontal = Alignment.Left
          Text.Style = StyleDatiDocRow
          Text.AddContent(Nota.Nota)

          Cell = Row.AddCell
          Cell.Paddings.Vertical = 3
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Width = New RelativeWidth(5)
          Cell = Row.AddCell
          Cell.Paddings.Vertical = 3
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Width = New RelativeWidth(10)
          Cell = Row.AddCell
          Cell.Paddings.Vertical = 3
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Width = New RelativeWidth(10)
          Cell = Row.AddCell
          Cell.Paddings.Vertical = 3
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Width = New RelativeWidth(10)
          Cell = Row.AddCell
          Cell.Paddings.Vertical = 3
          Cell.Width = New RelativeWidth(10)
          Cell.Borders.Right = New Border(Pens.Black)
          Cell = Row.AddCell
          Cell.Paddings.Vertical = 3
          Cell.Width = New RelativeWidth(5)
          Cell.Borders.Right = New Border(Pens.Black)
        End If
      Next


      'Stampa delle righe del documento 
      Dim FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
      ' Rows are drawn in the order RecuperaRigheFatturaProforma returns them, and each adds its
      ' taxable amount to the shared Hashtable below.
      Dim ListaRighe As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, TestataFattura.Chiave, , , PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Tutte)
      For Each Riga As PWKernel.FunzioniFattureProforma.RigaFatturaProforma In ListaRighe
        ' The description is reset for each row, so a row type matched by no case prints only the
        ' product code.
        DescrizioneRiga = ""
        Select Case Riga.TipoRiga
          Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Standard
            ' For standard rows the description is the first entry in the product's language list
            ' that matches two tests: its language equals Login.Lingua ignoring case, and its type
            ' is Completa or Breve. Whichever of the two types comes first in the list wins.
            ' Without a match the description stays empty.
            Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Riga.Prodotto, True)

            If Not Prodotto.DescrizioniInLingua Is Nothing Then
              For Each DescrProd As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
                If DescrProd.Lingua.ToLower = Login.Lingua.ToLower AndAlso (DescrProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Completa OrElse DescrProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Breve) Then
                  DescrizioneRiga = DescrProd.Valore
                  Exit For
                End If
              Next
            End If
          ' Row types whose value lies between NotaLibera and Libera inclusive print the
          ' description stored on the row itself.
          Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.NotaLibera To TelnoVan.TelnoVan.TipoRigaCicloAttivo.Libera
            DescrizioneRiga = Riga.DescrizioneProdotto
        End Select
        Row = Table.AddRow
        'Inserisco la cella che contiene la Descrizione del Prodotto.
        Cell = Row.AddCell
        Cell.Width = New RelativeWidth(50)
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Borders.Left = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Bottom
        Text = Cell.AddText
        Text.Alignment.Horizontal = Alignment.Left
        Text.Style = StyleDatiDocRow
        ' The cell shows the product code, a space, then the chosen description.
        Text.AddContent(Riga.Prodotto & " " & DescrizioneRiga)  'Descrizione 

        'Unità di misura
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(5)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Bottom
        Text = Cell.AddText
        Text.Alignment.Horizontal = Alignment.Center
        Text.Style = StyleDatiDocRow
        Text.AddContent(Riga.UnitaMisura)
        'Quantità
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Bottom
        ' Quantity is printed only when it is positive and the row type is Standard, Libera or
        ' RigaSpeciale; the negated pair of inequalities is true exactly for Standard or Libera. A
        ' quantity of 0, or any other row type, leaves the cell without text.
        If Riga.Quantita > 0 AndAlso (Not (Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Libera AndAlso Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Standard) OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSpeciale) Then
          Text = Cell.AddText
          Text.Alignment.Horizontal = Alignment.Right
          Text.Style = StyleDatiDocRow
          Text.AddContent(Riga.Quantita.ToString("N"))
        End If
        'Prezzo 
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Bottom
        Text = Cell.AddText
        Text.Alignment.Horizontal = Alignment.Right
        Text.Style = StyleDatiDocRow
        ' Price shows four decimals and is omitted when zero.
        If Riga.Prezzo <> 0 Then
          Text.AddContent(Riga.Prezzo.ToString("N4"))
        End If
        'Sconti
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Bottom
        Text = Cell.AddText
        Text.Alignment.Horizontal = Alignment.Right
        Text.Style = StyleDatiDocRow


        ' Non-zero discounts are joined with commas, each with the current culture's default
        ' decimals and a percent sign; for example, 10, 5, 0 gives "10.00%,5.00%". Because zeros
        ' are skipped, the text starts with Sconto2 when Sconto1 is zero and Sconto2 is not.
        Dim Sconi As String = ""
        If Riga.Sconto1 <> 0 Then Sconi = Sconi & Riga.Sconto1.ToString("N") & "%"
        If Riga.Sconto2 <> 0 Then Sconi = Sconi & If(Sconi = "", "", ",") & Riga.Sconto2.ToString("N") & "%"
        If Riga.Sconto3 <> 0 Then Sconi = Sconi & If(Sconi = "", "", ",") & Riga.Sconto3.ToString("N") & "%"
        Text.AddContent(Sconi)

        'Importo
        Cell = Row.AddCell
        Cell.Width = New RelativeWidth(10)
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Bottom
        Text = Cell.AddText
        Text.Alignment.Horizontal = Alignment.Right
        Text.Style = StyleDatiDocRow
        ' The amount cell stays empty for RigaSpeciale rows and for a zero price. Rows flagged
        ' Omaggio show the dictionary text instead of a number.
        If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSpeciale AndAlso Riga.Prezzo <> 0 Then
          If Riga.Omaggio = True Then
            Text.AddContent(Language.Item("omaggio"))
          Else
            ' The amount is the discounted unit price times the quantity, rounded to 2 decimals
            ' with Math.Round's default to-even rule. For example, 0.425 times 5 = 2.125 prints
            ' 2.12, whereas the VAT in the totals rounds midpoints away from zero.
            Text.AddContent(Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave) * Riga.Quantita, 2).ToString("N"))
          End If
        End If
        'Aliquota Iva 
        Cell = Row.AddCell
        Cell.Width = New RelativeWidth(5)
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Bottom
        Text = Cell.AddText
        Text.Alignment.Horizontal = Alignment.Right
        Text.Style = StyleDatiDocRow
        Dim ProvIVA As String = ""
        ' The VAT column shows the ESENZIONE field of the code in an_assogiva when that is
        ' non-blank, and the raw code otherwise.
        If (Riga.CodiceIva & "").Trim <> "" Then ProvIVA = Utility.GetCodeValue(DBData, "an_assogiva", Riga.CodiceIva, "CODICE", "ESENZIONE", True)
        If (ProvIVA & "").ToString.Trim <> "" Then
          Text.AddContent(ProvIVA)
        Else
          Text.AddContent(Riga.CodiceIva)
        End If


        'gestione dell'imponibile
        If Riga.Prezzo <> 0 AndAlso Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSpeciale Then
          ' Taxable amounts are summed per VAT code in the Hashtable shared with the footer. The
          ' filter is the same zero-price and RigaSpeciale test as the amount cell, but the
          ' Omaggio flag is not checked, so free rows still count. Standard and Libera rows add
          ' discounted price times quantity; other types add the discounted price alone; the sum
          ' is not rounded. For example, 10.00 x 3 and 5.50 x 2 under code 22 give one entry 22 =
          ' 41.00.
          If ElencoImponibili.ContainsKey(Riga.CodiceIva) Then
            'Esiste già un imponibile identificato da questo codice Iva.
            Dim ImportoIva As Decimal = ElencoImponibili.Item(Riga.CodiceIva)
            If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Standard OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Libera Then
              ImportoIva += FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave) * Riga.Quantita
            Else
              ImportoIva += FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave)
            End If
            ' Hashtable values are boxed, so the updated sum must be written back under the key.
            ElencoImponibili.Item(Riga.CodiceIva) = ImportoIva
          Else
            Dim ImportoIva As Decimal = 0
            'Non esiste nessun imponibile identificato da questo codiceIva.
            'Lo andiamo a creare e lo aggiungiamo all'oggetto Liste imponibili.
            If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Standard OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Libera Then
              ImportoIva = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave) * Riga.Quantita
            Else
              ImportoIva = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave)
            End If
            ' Add runs only when the key is missing, so it never meets a duplicate key.
            ElencoImponibili.Add(Riga.CodiceIva, ImportoIva)
          End If
        End If

        If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Standard Then
          ' Bill-of-materials components are listed right after their standard row, before that
          ' row's notes.
          Call PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, Riga)
        End If

        ' The row's own notes marked for the invoice come last, for every row type.
        Call PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, Riga)


      Next

      'Stampa delle note di Fondo 
      For Each Nota As PWKernel.FunzioniCommenti.Nota In Notes
        ' Footer notes use the same FATTURA test as the header notes and the same seven-column
        ' layout, placed after all item rows.
        If (Nota.CampiCodice.Item("POSIZIONE") & "").Trim = "FONDO" AndAlso (Nota.CampiCodice.Item("FATTURA") & "").Trim = "true" Then
          Row = Table.AddRow
          Cell = Row.AddCell
          Cell.Width = New RelativeWidth(50)
          Cell.Borders.Left = New Border(Pens.Black)
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Paddings.Vertical = 3
          Cell.Paddings.Horizontal = 3
          Cell.Alignment.Vertical = Alignment.Bottom
          Text = Cell.AddText
          Text.Alignment.Horizontal = Alignment.Left
          Text.Style = StyleDatiDocRow
          Text.AddContent(Nota.Nota)
          Cell = Row.AddCell
          Cell.Paddings.Vertical = 3
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Width = New RelativeWidth(5)
          Cell = Row.AddCell
          Cell.Paddings.Vertical = 3
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Width = New RelativeWidth(10)
          Cell = Row.AddCell
          Cell.Paddings.Vertical = 3
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Width = New RelativeWidth(10)
          Cell = Row.AddCell
          Cell.Paddings.Vertical = 3
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Width = New RelativeWidth(10)
          Cell = Row.AddCell
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Paddings.Vertical = 3
          Cell.Width = New RelativeWidth(10)
          Cell = Row.AddCell
          Cell.Borders.Right = New Border(Pens.Black)
          Cell.Paddings.Vertical = 3
          Cell.Width = New RelativeWidth(5)
        End If
      Next


      Dim InstructionDatiAcconto As String
      Dim CommandDatiAcconto As Odbc.OdbcCommand
      Dim AdapterDatiAcconto As Odbc.OdbcDataAdapter
      Dim ListaAcconti As New DataTable
      ' These are the advance payments of this invoice. Each prints as one line with its date
      ' converted from yyyyMMdd and its value with the "N" format. The wording is fixed Italian,
      ' whichever dictionary was chosen.
      InstructionDatiAcconto = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
      CommandDatiAcconto = New Odbc.OdbcCommand(InstructionDatiAcconto, DBData)
      AdapterDatiAcconto = New Odbc.OdbcDataAdapter(CommandDatiAcconto)
      AdapterDatiAcconto.Fill(ListaAcconti)
      For Each RigaDatiAcconto In ListaAcconti.Rows
        Row = Table.AddRow
        'Inserisco la cella che contiene la Descrizione del Prodotto.
        Cell = Row.AddCell
        Cell.Width = New RelativeWidth(50)
        Cell.Borders.Left = New Border(Pens.Black)
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Bottom
        Text = Cell.AddText
        Text.Alignment.Horizontal = Alignment.Left
        Text.Style = StyleDatiDocRow
        ' DATA must be yyyyMMdd text and VALORE must parse as a decimal. A failure in either
        ' throws, which stops the remaining advance lines and the fixed line that follows.
        Text.AddContent("Già pagato con acconto in data " & Date.ParseExact(RigaDatiAcconto.Item("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & (Decimal.Parse(RigaDatiAcconto.Item("VALORE"))).ToString("N"))  'Descrizione 
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(5)
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(5)
      Next

      ' A fixed statement line closes the item rows on every invoice, after any advance lines.
      Row = Table.AddRow
      'Inserisco la cella che contiene la Descrizione del Prodotto.
      Cell = Row.AddCell
      Cell.Width = New RelativeWidth(50)
      Cell.Borders.Left = New Border(Pens.Black)
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Paddings.Vertical = 3
      Cell.Paddings.Horizontal = 3
      Cell.Alignment.Vertical = Alignment.Bottom
      Text = Cell.AddText
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleDatiDocRow
      Text.AddContent("CONTRIBUTO CONAI ASSOLTO OVE DOVUTO")
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 3
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Width = New RelativeWidth(5)
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 3
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Width = New RelativeWidth(10)
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 3
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Width = New RelativeWidth(10)
      Cell = Row.AddCell
      Cell.Paddings.Vertical = 3
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Width = New RelativeWidth(10)
      Cell = Row.AddCell
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Paddings.Vertical = 3
      Cell.Width = New RelativeWidth(10)
      Cell = Row.AddCell
      Cell.Borders.Right = New Border(Pens.Black)
      Cell.Paddings.Vertical = 3
      Cell.Width = New RelativeWidth(5)


    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub
  ''' <summary>
  ''' Crea le righe di dettaglio della riga dell'offerta.
  ''' </summary>
  ''' <param name="Table"></param>
  ''' <param name="RigaFattura"></param>
  ''' <remarks></remarks>
  Private Sub PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
    Dim StyleDatiDocRow As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
    Dim Row As Siberix.Report.Table.IRow
    Dim Cell As Siberix.Report.Table.ICell
    Dim Text As Siberix.Report.Text.IText
    Try
      Dim Nota As PWKernel.FunzioniCommenti.Nota
      ' Only the row's notes whose RIPORTASUFATTURA field is "true" after Trim are printed. The
      ' text goes in as rich content, like the "<br>" used in the VAT summary, not as plain text.
      For Each Nota In RigaFattura.ListaNote

        'Stampo solo le note da riportare in fattura
        If (Nota.CampiCodice.Item("RIPORTASUFATTURA") & "").Trim <> "true" Then
          Continue For
        End If

        Row = Table.AddRow
        Cell = Row.AddCell
        Cell.Width = New RelativeWidth(50)
        Cell.Borders.Left = New Border(Pens.Black)
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Bottom
        Dim Text2 As Siberix.Report.Text.IText = Cell.AddText
        Text2.Alignment.Horizontal = Alignment.Left
        Text2.Style = StyleDatiDocRow
        Text2.AddRichContent(Nota.Nota)
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(5)
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(5)
      Next

    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub
  ''' <summary>
  ''' Funzione che esplode la distinta del prodotto nella fattura.
  ''' </summary>
  ''' <param name="DBData"></param>
  ''' <param name="Table"></param>
  ''' <param name="RigaFattura"></param>
  ''' <remarks></remarks>
  Private Sub PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
    Dim StyleDatiDocRow As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
    Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
    Dim InstructionDistinte As String
    Dim AdapterDistinta As Odbc.OdbcDataAdapter
    Dim DistintaProdotto As New DataTable
    Dim Row As Siberix.Report.Table.IRow
    Dim Cell As Siberix.Report.Table.ICell
    Dim Text As Siberix.Report.Text.IText
    Try
      ' Components stored for this invoice row are read from dt_fatven_rows_dis by row key. When
      ' there are none, nothing at all is added to the table.
      InstructionDistinte = "SELECT * FROM dt_fatven_rows_dis WHERE CHIAVERIGA='" & RigaFattura.Chiave & "'"
      AdapterDistinta = New Odbc.OdbcDataAdapter(InstructionDistinte, DBData)
      AdapterDistinta.Fill(DistintaProdotto)

      ' The heading row with the compostoda label is added only when components exist, and it sits
      ' above them.
      If DistintaProdotto.Rows.Count > 0 Then
        Row = Table.AddRow
        'Inserisco la cella che contiene la Descrizione del Prodotto.
        Cell = Row.AddCell
        Cell.Width = New RelativeWidth(50)
        Cell.Borders.Left = New Border(Pens.Black)
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Bottom
        Text = Cell.AddText
        Text.Alignment.Horizontal = Alignment.Left
        Text.Style = StyleDatiDocRow
        Text.AddContent(Language("compostoda"))
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(5)
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(10)
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(5)
      End If

      For Each ElementoDistinta As DataRow In DistintaProdotto.Rows
        Dim DescrizioneRiga As String = ""
        ' The description of each component follows the same language rule as standard rows: first
        ' entry matching Login.Lingua with type Completa or Breve.
        Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ElementoDistinta.Item("PRODOTTO"), True)

        If Not Prodotto.DescrizioniInLingua Is Nothing Then
          For Each DescrProd As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
            If DescrProd.Lingua.ToLower = Login.Lingua.ToLower AndAlso (DescrProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Completa OrElse DescrProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Breve) Then
              DescrizioneRiga = DescrProd.Valore
              Exit For
            End If
          Next
        End If
        Row = Table.AddRow
        'Inserisco la cella che contiene la Descrizione del Prodotto.
        Cell = Row.AddCell
        Cell.Width = New RelativeWidth(50)
        Cell.Borders.Left = New Border(Pens.Black)
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Alignment.Vertical = Alignment.Bottom
        Text = Cell.AddText
        Text.Alignment.Horizontal = Alignment.Left
        Text.Style = StyleDatiDocRow
        ' The cell shows the component code and description joined by " - "; the description is
        ' empty when no entry matched.
        Text.AddContent(ElementoDistinta.Item("PRODOTTO").ToString & " - " & DescrizioneRiga)  'Descrizione 

        'Scrivo la cella della Unità di Misura
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(5)
        Text = Cell.AddText
        Text.Alignment.Horizontal = Alignment.Right
        Text.Style = StyleDatiDocRow
        ' The unit of measure comes from the product record, not from the invoice row, and is
        ' right-aligned, unlike on item rows.
        Text.AddContent(Prodotto.UnitaMisura)


        'Scrivo la cella della Quantita
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Paddings.Horizontal = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)
        Text = Cell.AddText
        Text.Alignment.Horizontal = Alignment.Right
        Text.Style = StyleDatiDocRow
        ' The component quantity is its coefficient times the invoice row quantity, with two
        ' decimals: coefficient 2.5 on a row of quantity 4 prints 10.00.
        Text.AddContent(Decimal.Parse(ElementoDistinta.Item("COEFFICIENTE") * RigaFattura.Quantita).ToString("N2"))

        'Prezzo
        Cell = Row.AddCell
        ' Price, discount, amount and VAT cells stay empty for components, and components never
        ' enter the taxable totals.
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)

        'Colonna Sconto
        Cell = Row.AddCell
        Cell.Paddings.Vertical = 3
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Width = New RelativeWidth(10)

        'Colonna importo
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(10)

        'Colonna iva
        Cell = Row.AddCell
        Cell.Borders.Right = New Border(Pens.Black)
        Cell.Paddings.Vertical = 3
        Cell.Width = New RelativeWidth(5)
      Next

    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub
  ''' <summary>
  ''' Funzione che crea le'divider delle righe'
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Sub PDF_Body_DatiDoc_Divider(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma)
    Dim StyleIntestazione As Siberix.Report.Text.Style
    Dim Divider As Siberix.Report.Table.IDivider
    Dim Cell As Siberix.Report.Table.ICell
    Dim Table As Siberix.Report.Table.ITable
    Dim Row As Siberix.Report.Table.IRow
    Dim Text As Siberix.Report.Text.IText
    Try
      StyleIntestazione = New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
      ' Configures the item table's divider: fixed height 120, Inner set, and one top-bordered
      ' cell. Its bottom-aligned text is the continuation label between runs of dashes; that label
      ' is read without a ContainsKey check.
      Divider = TablePrincipale.Divider

      Divider.Height = New FixedHeight(120)
      Divider.Inner = True

      Cell = Divider.AddCell()
      Table = Cell.AddTable()
      Table.Spacings.All = 0
      Table.Paddings.All = 0

      Row = Table.AddRow
      Cell = Row.AddCell
      Cell.Borders.Top = New Border(Pens.Black)
      Cell.Alignment.Vertical = Alignment.Bottom
      Text = Cell.AddText
      Text.Style = StyleIntestazione
      Text.Alignment = TextAlignment.Center
      Text.AddContent("--------------- " & Language.Item("dallevan_continuaallaprossimapagina") & " ---------------")

    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  '########################
  '### DATI DEL FOOTER
  '########################
  ''' <summary>
  ''' Crea la parte o il body che riguarda il footer della tabella
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Sub PDF_Body_TabellaFooter(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
    Dim StyleTotaliIvaIntestazione As Siberix.Report.Text.Style
    Dim StyleTotaliIvaRiga As Siberix.Report.Text.Style
    Dim Row As Siberix.Report.Table.IRow
    Dim Cella As Siberix.Report.Table.ICell
    Try

      ' The totals row is added first, before the bank rows below, so it sits directly under the
      ' item block in the outer table.
      StyleTotaliIvaIntestazione = New Siberix.Report.Text.Style(New Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
      StyleTotaliIvaRiga = New Siberix.Report.Text.Style(New Font("Arial", 9), Brushes.Black)

      'Funzione che crea il totale della fattura
      Call PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

      Dim Style As Siberix.Report.Text.Style
      Dim Text As Siberix.Report.Text.IText
      Style = New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
      ' The variable is reused for a 5 pt style, which the bank label and the final spacing row
      ' use.
      StyleTotaliIvaIntestazione = New Siberix.Report.Text.Style(New Font("Arial", 5), Brushes.Black)


      ' The bank block is two full-width rows: a label row with top and side borders and a data
      ' row with bottom and side borders, together forming one box.
      Row = Table.AddRow()

      Cella = Row.AddCell()
      Cella.Width = New RelativeWidth(100)
      Cella.Borders.Top = New Border(Pens.Black)
      Cella.Borders.Right = New Border(Pens.Black)
      Cella.Borders.Left = New Border(Pens.Black)
      Cella.Paddings.Vertical = 1
      Cella.Paddings.Horizontal = 3
      Cella.Alignment.Vertical = Alignment.Top

      Text = Cella.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleTotaliIvaIntestazione
      Text.AddContent(Language.Item("dallevan_bancaappoggio"))
      Row = Table.AddRow()

      Cella = Row.AddCell()
      Cella.Width = New RelativeWidth(100)
      Cella.Borders.Bottom = New Border(Pens.Black)
      Cella.Borders.Right = New Border(Pens.Black)
      Cella.Borders.Left = New Border(Pens.Black)
      Cella.Paddings.Vertical = 1
      Cella.Paddings.Horizontal = 3
      Cella.Alignment.Vertical = Alignment.Top

      Text = Cella.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = Style
      ' When BancaAppoggio is blank or Nothing (VB compares Nothing equal to ""), the fixed
      ' literal in the Else branch is printed. Otherwise the company bank record supplies
      ' description, IBAN and BIC, joined by double dashes as rich content.
      If TestataFattura.BancaAppoggio <> "" Then
        Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Login)
        Dim DatiBanca As New FunzioniPegasoWeb.StrutturaBancaAzienda
        DatiBanca = FunzionePegasoWeb.RecuperaBancaAzienda(TestataFattura.BancaAppoggio, True)
        Text.AddRichContent(DatiBanca.Descrizione & "  --  IBAN: " & DatiBanca.Iban & "  --  BIC-SWIFT: " & DatiBanca.Bic)
      Else
        Text.AddRichContent("BANCA ESEMPIO  --  IBAN: IT 00 X 00000 00000 000000000000  --  BIC-SWIFT: XXXXITXX000")
      End If

      ' An unbordered row holding a single space ends the outer table below the bank box.
      Row = Table.AddRow()

      Cella = Row.AddCell()
      Cella.Width = New RelativeWidth(100)
      Cella.Paddings.Vertical = 1
      Cella.Paddings.Horizontal = 3
      Cella.Alignment.Vertical = Alignment.Top

      Text = Cella.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleTotaliIvaIntestazione
      Text.AddContent(" ")


    Catch ex As Exception
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub



  ''' <summary>
  ''' Funzione che crea il totale della fattura
  ''' </summary>
  ''' <param name="DBData"></param>
  ''' <param name="Table"></param>
  ''' <param name="TestataFattura"></param>
  ''' <remarks></remarks>
  Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
    Dim StyleTotaliIvaIntestazione As Siberix.Report.Text.Style
    Dim StyleTotaliIvaRiga As Siberix.Report.Text.Style
    Dim StyleTotaliIvaRigaminiFont As Siberix.Report.Text.Style
    Dim StyleTotaliIvaRigamicroFont As Siberix.Report.Text.Style
    Dim Row As Siberix.Report.Table.IRow
    Dim Cella As Siberix.Report.Table.ICell
    Dim Text As Siberix.Report.Text.IText
    Try
      StyleTotaliIvaIntestazione = New Siberix.Report.Text.Style(New Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
      StyleTotaliIvaRiga = New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
      StyleTotaliIvaRigaminiFont = New Siberix.Report.Text.Style(New Font("Arial", 4), Brushes.Black)
      StyleTotaliIvaRigamicroFont = New Siberix.Report.Text.Style(New Font("Arial", 6), Brushes.Black)

      ' One row of fixed height 70 holds four cells with widths 30, 45, 10 and 15: VAT summary,
      ' payment schedule, total label and total amount.
      Row = Table.AddRow()
      Row.Height = New FixedHeight(70)

      Cella = Row.AddCell()
      Cella.Width = New RelativeWidth(30)
      Cella.Borders.Top = New Border(Pens.Black)
      Cella.Borders.Left = New Border(Pens.Black)
      Cella.Paddings.Vertical = 1
      Cella.Paddings.Horizontal = 1
      Cella.Alignment.Vertical = Alignment.Top
      ' The VAT summary is a nested table with columns 34, 33 and 33: code with description,
      ' taxable amount and tax. Its first row holds the three labels.
      Dim TableIva As Siberix.Report.Table.ITable = Cella.AddTable()
      Dim RigaIva As Siberix.Report.Table.IRow = TableIva.AddRow()

      Dim CellaIVA As Siberix.Report.Table.ICell
      CellaIVA = RigaIva.AddCell()
      CellaIVA.Paddings.Vertical = 1
      CellaIVA.Paddings.Horizontal = 1
      CellaIVA.Width = New RelativeWidth(34)
      Text = CellaIVA.AddText()
      Text.Alignment.Horizontal = Alignment.Center
      Text.Style = StyleTotaliIvaRigaminiFont
      Text.AddContent(Language.Item("dallevan_iva"))

      CellaIVA = RigaIva.AddCell()
      CellaIVA.Paddings.Vertical = 1
      CellaIVA.Paddings.Horizontal = 1
      CellaIVA.Width = New RelativeWidth(33)
      Text = CellaIVA.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleTotaliIvaRigaminiFont
      Text.AddContent(Language.Item("dallevan_imponibile"))
      CellaIVA = RigaIva.AddCell()
      CellaIVA.Paddings.Vertical = 1
      CellaIVA.Paddings.Horizontal = 1
      CellaIVA.Width = New RelativeWidth(33)
      Text = CellaIVA.AddText()
      Text.Alignment.Horizontal = Alignment.Center
      Text.Style = StyleTotaliIvaRigaminiFont
      Text.AddContent(Language.Item("dallevan_imposta"))

      Dim ImportoTotaleIVA As Decimal = 0


      ' Entries come in Hashtable order, which need not match the order in which codes first
      ' appeared on the rows.
      If Not (ElencoImponibili Is Nothing) Then
        For Each ImponibileIVA In ElencoImponibili
          RigaIva = TableIva.AddRow()

          CellaIVA = RigaIva.AddCell()
          CellaIVA.Paddings.Vertical = 1
          CellaIVA.Paddings.Horizontal = 1
          CellaIVA.Width = New RelativeWidth(34)
          Text = CellaIVA.AddText()
          Text.Alignment.Horizontal = Alignment.Left
          Text.Style = StyleTotaliIvaRigamicroFont
          ' When the code has a non-blank DESCRIZIONEAGGIUNTIVA, it is printed as rich text: the
          ' code and that text, a line break, then DESCRIZIONE. Otherwise one plain line shows the
          ' code and DESCRIZIONE.
          Dim Estesa As String = Utility.GetCodeValue(DBData, "an_assogiva", ImponibileIVA.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True) & ""
          If Estesa.Trim <> "" Then
            Text.AddRichContent(ImponibileIVA.key.ToString & " - " & Estesa & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", ImponibileIVA.key, "CODICE", "DESCRIZIONE", True).ToString)
          Else
            Text.AddContent(ImponibileIVA.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", ImponibileIVA.key, "CODICE", "DESCRIZIONE", True).ToString)
          End If

          Dim Differenza, DifferenzaExtra As Decimal
          Differenza = ImponibileIVA.value
          Dim Aliquota As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", ImponibileIVA.key, "CODICE", "ALIQUOTA", True)
          ' Tax per code is the taxable amount divided by 100 times ALIQUOTA, rounded to 2
          ' decimals away from zero: 41.00 at 22 gives 9.02, and 12.25 at 10 gives 1.225, printed
          ' as 1.23. ImportoTotaleIVA adds up these rounded values and feeds both the schedule and
          ' the grand total.
          DifferenzaExtra = Math.Round(Differenza / 100 * Aliquota, 2, MidpointRounding.AwayFromZero)
          ImportoTotaleIVA = ImportoTotaleIVA + DifferenzaExtra

          CellaIVA = RigaIva.AddCell()
          CellaIVA.Paddings.Vertical = 1
          CellaIVA.Paddings.Horizontal = 1
          CellaIVA.Width = New RelativeWidth(33)
          Text = CellaIVA.AddText()
          Text.Alignment.Horizontal = Alignment.Right
          Text.Style = StyleTotaliIvaRigamicroFont
          Text.AddContent(Differenza.ToString("N"))

          CellaIVA = RigaIva.AddCell()
          CellaIVA.Paddings.Vertical = 1
          CellaIVA.Paddings.Horizontal = 1
          CellaIVA.Width = New RelativeWidth(33)
          Text = CellaIVA.AddText()
          Text.Alignment.Horizontal = Alignment.Right
          Text.Style = StyleTotaliIvaRigamicroFont
          Text.AddContent(DifferenzaExtra.ToString("N"))

        Next
      End If

      ' The schedule cell takes 45 of the width; its nested table starts with the label row, and
      ' instalments follow in rows of three.
      Cella = Row.AddCell()
      Cella.Width = New RelativeWidth(45)
      Cella.Borders.Top = New Border(Pens.Black)
      Cella.Borders.Left = New Border(Pens.Black)
      Cella.Paddings.Vertical = 1
      Cella.Paddings.Horizontal = 1
      Cella.Alignment.Vertical = Alignment.Top
      Dim TableIva2 As Siberix.Report.Table.ITable = Cella.AddTable()
      Dim RigaIva2 As Siberix.Report.Table.IRow = TableIva2.AddRow()

      Dim ModalitaPagamento As FunzioniModalitaPagamento
      'Scrivo la scadenza dei pagamenti
      CellaIVA = RigaIva2.AddCell()
      CellaIVA.Paddings.Vertical = 1
      CellaIVA.Paddings.Horizontal = 1
      CellaIVA.Width = New RelativeWidth(100)
      Text = CellaIVA.AddText()
      Text.Alignment.Horizontal = Alignment.Left
      Text.Style = StyleTotaliIvaRigaminiFont
      Text.AddContent(Language.Item("dallevan_scadenze"))


      ModalitaPagamento = New FunzioniModalitaPagamento(Login)
      Dim SommaIva As Integer = 1
      If TestataFattura.Chiave > 0 Then
        Dim InstructionAcconti As String
        Dim CommandAcconti As Odbc.OdbcCommand
        Dim ValoreAcconto As Object
        Dim ValoreAnticipo As Decimal = 0

        ' SUM yields DBNull when the invoice has no advances, which leaves ValoreAnticipo at 0.
        ' The value is used only by the computed schedule.
        InstructionAcconti = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
        CommandAcconti = New Odbc.OdbcCommand(InstructionAcconti, DBData)
        ValoreAcconto = CommandAcconti.ExecuteScalar()
        If Not (ValoreAcconto Is DBNull.Value) Then ValoreAnticipo = CType(ValoreAcconto, Decimal)

        ' Three sources are tried in order: the invoice's own schedule, then the schedule
        ' register, then one computed from the payment mode. The first non-empty source is printed
        ' and the others are ignored.
        Dim FunzioneScadenziario As New FunzioniScadenziari(Login)
        Dim ScadenzeScadenziario As ArrayList
        Dim ScadenzeFattura As ArrayList

        'Recupero le scadenze dallo scadenziaro e dalla fattura per vedere se vanno stampate da fattura
        'oppure devono essere calcolare da modalita di pagamento
        ScadenzeScadenziario = FunzioneScadenziario.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.AttivoPassivo)
        'Recupero dalla fattura
        ScadenzeFattura = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFattura.Chiave)

        Dim ScadenzaFattura As FunzioniFattureProforma.ScadenzaFatturaProforma
        Dim ScadenzaScadenziario As FunzioniScadenziari.Scadenza
        Dim ScadenzaModPagamento As FunzioniModalitaPagamento.Scadenza

        'Se sono previste nelle scadenze da fattura le vedo a stampo quelle
        'altrimenti vado a calcolare sempre da modalita di pagamento
        If Not ScadenzeFattura Is Nothing AndAlso ScadenzeFattura.Count > 0 Then
          ' Each printed line holds three instalments: a new row starts at indexes 0, 3, 6 and so
          ' on. Five instalments therefore fill one row of three and one of two, each cell 34
          ' wide.
          For I = 0 To ScadenzeFattura.Count - 1
            If (I = 0) OrElse (I Mod 3 = 0) Then
              RigaIva2 = TableIva2.AddRow
            End If
            ScadenzaFattura = ScadenzeFattura(I)

            CellaIVA = RigaIva2.AddCell()
            CellaIVA.Paddings.Vertical = 1
            CellaIVA.Paddings.Horizontal = 1
            CellaIVA.Width = New RelativeWidth(34)
            Text = CellaIVA.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StyleTotaliIvaRigamicroFont
            ' Negative amounts are shown without their sign, so -100 prints as 100 with the "N"
            ' format's decimals.
            If ScadenzaFattura.Importo < 0 Then
              Text.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(ScadenzaFattura.Importo).ToString("N"))
            Else
              Text.AddContent(Date.ParseExact(ScadenzaFattura.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ScadenzaFattura.Importo.ToString("N"))
            End If
          Next
        ElseIf Not ScadenzeScadenziario Is Nothing AndAlso ScadenzeScadenziario.Count <> 0 Then
          For I = 0 To ScadenzeScadenziario.Count - 1
            If (I = 0) OrElse (I Mod 3 = 0) Then
              RigaIva2 = TableIva2.AddRow
            End If
            ScadenzaScadenziario = ScadenzeScadenziario(I)

            CellaIVA = RigaIva2.AddCell()
            CellaIVA.Paddings.Vertical = 1
            CellaIVA.Paddings.Horizontal = 1
            CellaIVA.Width = New RelativeWidth(34)
            Text = CellaIVA.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StyleTotaliIvaRigamicroFont
            ' Register entries follow the same layout and sign rule as the invoice's own schedule.
            If ScadenzaScadenziario.Importo < 0 Then
              Text.AddContent(Date.ParseExact(ScadenzaScadenziario.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(ScadenzaScadenziario.Importo).ToString("N"))
            Else
              Text.AddContent(Date.ParseExact(ScadenzaScadenziario.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & ScadenzaScadenziario.Importo.ToString("N"))
            End If
          Next
        Else
          'Chiamare la funzione che genera le scadenze da modalita di pagamento e poi creare e stampare le scadenze.
          ScadenzeScadenziario = ModalitaPagamento.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - ValoreAnticipo, ImportoTotaleIVA, Intestatario.AttributiFinanziari, 0, 0)

          ' The computed schedule receives the invoice total less advances, the VAT total from the
          ' summary and the holder's financial attributes. With a total of 1000, advances of 200
          ' and VAT of 220, CalcoloScadenze gets 800 and 220. Each printed instalment is
          ' ValoreRata plus ValoreIva.
          If Not ScadenzeScadenziario Is Nothing AndAlso ScadenzeScadenziario.Count > 0 Then
            For I = 0 To ScadenzeScadenziario.Count - 1
              If I = 0 OrElse I Mod 3 = 0 Then
                RigaIva2 = TableIva2.AddRow
              End If
              ScadenzaModPagamento = ScadenzeScadenziario(I)

              CellaIVA = RigaIva2.AddCell()
              CellaIVA.Paddings.Vertical = 1
              CellaIVA.Paddings.Horizontal = 1
              CellaIVA.Width = New RelativeWidth(34)
              Text = CellaIVA.AddText()
              Text.Alignment.Horizontal = Alignment.Left
              Text.Style = StyleTotaliIvaRigamicroFont
              Text.AddContent(Date.ParseExact(ScadenzaModPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Add(ScadenzaModPagamento.ValoreRata, ScadenzaModPagamento.ValoreIva).ToString("N"))
            Next
          End If
        End If

      End If


      ' The total shows Valuta, a space, then Totale plus the VAT computed above with two
      ' decimals: Totale 41.00 and VAT 9.02 give 50.02 after the currency. Advances are not
      ' subtracted here. Given the key check in GeneraStampa, the blank branch does not run on
      ' that path.
      If TestataFattura.Chiave > 0 Then
        Cella = Row.AddCell()
        Cella.Width = New RelativeWidth(10)
        Cella.Borders.Top = New Border(Pens.Black)
        Cella.Borders.Left = New Border(Pens.Black)
        Cella.Paddings.Vertical = 3
        Cella.Paddings.Horizontal = 3
        Cella.Alignment.Vertical = Alignment.Top
        Text = Cella.AddText()
        Text.Alignment.Horizontal = Alignment.Right
        Text.Style = StyleTotaliIvaIntestazione
        ' The total label falls back to the plain word when the dictionary lacks it.
        If Language.ContainsKey("totale") Then
          Text.AddContent(Language.Item("totale"))
        Else
          Text.AddContent("totale")
        End If
        Text.AddContent(": ")

        Cella = Row.AddCell()
        Cella.Width = New RelativeWidth(15)
        Cella.Borders.Top = New Border(Pens.Black)
        Cella.Borders.Right = New Border(Pens.Black)
        Cella.Paddings.Vertical = 3
        Cella.Paddings.Horizontal = 3
        Cella.Alignment.Vertical = Alignment.Top
        Text = Cella.AddText()
        Text.Alignment.Horizontal = Alignment.Center
        Text.Style = StyleTotaliIvaRiga
        Text.AddContent(TestataFattura.Valuta & " " & (Decimal.Parse(TestataFattura.Totale + ImportoTotaleIVA)).ToString("N2"))
      Else
        Cella = Row.AddCell()
        Cella.Width = New RelativeWidth(10)
        Cella.Borders.Top = New Border(Pens.Black)
        Cella.Borders.Left = New Border(Pens.Black)
        Cella.Paddings.Vertical = 3
        Cella.Paddings.Horizontal = 3
        Cella.Alignment.Vertical = Alignment.Top
        Text = Cella.AddText()
        Text.Alignment.Horizontal = Alignment.Right
        Text.Style = StyleTotaliIvaIntestazione
        Text.AddContent(" ")

        Cella = Row.AddCell()
        Cella.Width = New RelativeWidth(15)
        Cella.Borders.Top = New Border(Pens.Black)
        Cella.Borders.Right = New Border(Pens.Black)
        Cella.Paddings.Vertical = 3
        Cella.Paddings.Horizontal = 3
        Cella.Alignment.Vertical = Alignment.Top
        Text = Cella.AddText()
        Text.Alignment.Horizontal = Alignment.Center
        Text.Style = StyleTotaliIvaRiga
        Text.AddContent(" ")
      End If

    Catch ex As Exception
      ' A failure here leaves the totals row partly built; the caller still adds the bank rows
      ' after this call returns.
      Call Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub


#End Region

End Class
