' Builds an A4 portrait PDF of one sales invoice or credit note from the company database, then
' returns the value CryptData produces from the saved file's path. GeneraStampa opens one ODBC
' connection, reads the invoice header and passes both down a chain of private builders: page
' header and footer first, then the main table with the header block and item lines, then the
' totals row. A Hashtable filled per VAT code while the lines are drawn is read afterwards by the
' totals, so the lines must be built first. Each private builder logs its own exceptions and
' returns, so a failure drops only its part.
Imports System.Data.Odbc
Imports System.IO
Imports PWKernel
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniDocumentoFiscale
Imports PWKernel.FunzioniLiquidazioneIva
Imports PWKernel.FunzioniContoCorrenti
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniDDTVendita
Imports PWKernel.FunzioniModalitaPagamento
Imports PWKernel.FunzioniInvio
Imports PWKernel.FunzioniEsportazione
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniSedi
Imports PWKernel.FunzioniDipendenti
Imports PWKernel.FunzioniOrdini
Imports PWKernel.FunzioniOrdiniFornitori
Imports PWKernel.FunzioniTrasferimenti
Imports PWKernel.FunzioniReceipt
Imports PWKernel.FunzioniLineeScarico
Imports PWKernel.FunzioniTracciabilita
Imports PWKernel.FunzioniCicloAttivo
Imports PWKernel.FunzioniCameraSicurezzaRegistrazione
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniDirectCommerce
Imports Siberix.Report
Imports System.Drawing.Image

''' <summary>
''' Each instance keeps the login, the label dictionary and the decimal settings chosen at
''' construction; GeneraStampa can be called more than once on the same instance, because every call
''' opens and closes its own connection and builds a new Report.
''' </summary>
Public Class SB_FatturaVendita


	''' <summary>
	''' Supplies the connection string (DBAziendaString), the argument for every helper constructor
	''' and the user passed to each LogRecord call.
	''' </summary>
	Private Login As TelnoVan.TelnoVan.StrutturaLogin
	''' <summary>
	''' Helper built from Login; provides paths, GetCodeValue lookups, IsDate checks, CryptData and
	''' LogRecord to every method below.
	''' </summary>
	Private Utility As TelnoVan.TelnoVan

	''' <summary>
	''' Label dictionary loaded once in the constructor. Every label is read with ContainsKey first
	''' and falls back to a hard-coded Italian string, so a missing key gives the fallback text
	''' instead of an exception.
	''' </summary>
	Private Language As Dictionary(Of String, String)
	''' <summary>
	''' Reads the invoice header, its notes, its lines and its stored due dates; every read goes
	''' through the connection handed in by the caller.
	''' </summary>
	Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
	Private FunzioniElementi As PWKernel.FunzioniElementi
	''' <summary>
	''' Decimal places for the Prezzo column, used as the precision of the "N" format; e.g. 3 prints
	''' 12.5 as 12.500, with separators from the current culture.
	''' </summary>
	Private NumeroDecimaliValori As Integer
	''' <summary>
	''' Decimal places for line quantities in the Quantità column.
	''' </summary>
	Private NumeroDecimaliQuantita As Integer
	''' <summary>
	''' Decimal places shown for each of the three line discounts.
	''' </summary>
	Private NumeroDecimaliSconti As Integer
	''' <summary>
	''' Set to 2 in the constructor; no key in ListaParametri changes it.
	''' </summary>
	Private NumeroDecimaliTotali As Integer

#Region "Costruttori"
	''' <summary>
	''' Builds the helpers from the login and reads three optional precision settings from
	''' ListaParametri. A missing key or a blank value keeps the default of 2. Any other value goes
	''' through Integer.Parse with no guard here, so a non-numeric entry such as "x" makes the
	''' constructor throw a FormatException to its caller. Example: NUMERODECIMALISCONTI = "1" shows
	''' a 12.5 discount as 12.5%.
	''' </summary>
	Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionary As String, ByVal ListaParametri As Dictionary(Of String, String))
		Login = LoginValue
		Utility = New TelnoVan.TelnoVan(Login)
		FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
		FunzioniElementi = New PWKernel.FunzioniElementi(Login)
		' Requests the dictionary at IndirizzoDictionary with "it" and "application" as the other
		' two arguments; all later label lookups read only this dictionary.
		Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")

		NumeroDecimaliValori = 2
		' Appending "" turns a Nothing value into an empty string before Trim, so a key that is
		' present but empty keeps the default instead of reaching Integer.Parse.
		If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri.Item("NUMERODECIMALIVALORI") & "").Trim <> "" Then
			NumeroDecimaliValori = Integer.Parse(ListaParametri.Item("NUMERODECIMALIVALORI"))
		End If

		NumeroDecimaliQuantita = 2
		If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri.Item("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
			NumeroDecimaliQuantita = Integer.Parse(ListaParametri.Item("NUMERODECIMALIQUANTITA"))
		End If

		NumeroDecimaliSconti = 2
		If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri.Item("NUMERODECIMALISCONTI") & "").Trim <> "" Then
			NumeroDecimaliSconti = Integer.Parse(ListaParametri.Item("NUMERODECIMALISCONTI"))
		End If

		NumeroDecimaliTotali = 2

	End Sub


#End Region


#Region "Funzioni_Pubbliche"
	''' <summary>
	''' Returns the CryptData form of the full PDF path, or an empty string when opening the
	''' connection, loading the header, publishing or CryptData fails. Only exceptions raised
	''' directly in this method reach its catch; errors inside the drawing helpers are logged there,
	''' and the PDF is still published without the failed part.
	''' </summary>
	Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
		Dim DBCentrale As New OdbcConnection
		Try
			'Apro la connessione con il database della ditta
			DBCentrale.ConnectionString = Login.DBAziendaString
			' The same open connection is handed to every drawing helper. They only read through
			' it and none of them closes it, so it stays open until the Finally block.
			DBCentrale.Open()

			Dim DatiFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBCentrale, ChiaveFattura)
			' A header with Chiave 0 or below counts as not found. Throwing here sends control to
			' the catch, which logs and returns an empty string, so no file is written.
			If Not DatiFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

			' The name depends only on the invoice number, so printing the same invoice again
			' writes to the same path. For example, NumeroFattura "130045" gives FTV_130045.pdf.
			Dim Nomefile As String = "FTV_" & DatiFattura.NumeroFattura & ".pdf"
			' The file name is appended to the path CreatePath returns with no separator added
			' here.
			Dim NomeFilePDF As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathGeneric, "GENERIC", "", "", 0, "") & Nomefile

			'Creo il report che verrà generato
			Dim Report As New Siberix.Report.Report

			' Fills the report in place; PDF receives it ByRef but only adds a section to it and
			' does not replace it.
			PDF(DBCentrale, Report, DatiFattura)

			' Writes the finished report to NomeFilePDF in PDF format; an exception here goes to
			' the catch below and the caller gets an empty string.
			Report.Publish(NomeFilePDF, Siberix.Report.FileFormat.Pdf)

			Return Utility.CryptData(NomeFilePDF)

		Catch ex As Exception
			' The log entry carries the current user; the message is one of the er_ codes thrown
			' above or the original exception.
			Utility.LogRecord(ex, Login.Utente)
			' An empty string is the only failure signal the caller receives; the details exist
			' only in the log.
			Return ""
		Finally
			'Chiudo la connessione
			If DBCentrale.State <> ConnectionState.Closed Then DBCentrale.Close()
		End Try
	End Function
#End Region

#Region "Funzioni_Private"
	''' <summary>
	''' Creates the single A4 portrait section and fills it in a fixed order: page header, page
	''' footer with page numbering, then the body container. Only the body step, PDF_DatiDoc, reads
	''' from the database.
	''' </summary>
	Private Sub PDF(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)
		Try
			'Creo una nuova sezione su cui andrò a scrivere
			Dim Section As Siberix.Report.Section.ISection = Report.AddSection()
			'Definisco il formato da pagina a cui andrò a stampare
			Section.PageSize = Siberix.Report.PageSizes.A4
			'Definisco l'orientamento della pagina: in questo caso Portrait (verticale)
			Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

			' Header and footer are attached to the section before the body is built; each of them
			' catches its own errors, so a failure in either one does not stop the body from being
			' drawn.
			PDF_Header(Section)
			PDF_Footer(Section)

			' All invoice content goes into this one container: the header block, the lines and
			' the totals row.
			Dim ContainerDati As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
			PDF_DatiDoc(DBData, ContainerDati, TestataFattura)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Draws the repeating page header. The company logo is drawn when its file exists. The company
	''' name follows in 8-point bold, then the address and contact block in 7 point, both
	''' left-aligned at x = 245.
	''' </summary>
	Private Sub PDF_Header(ByRef Section As Siberix.Report.Section.ISection)
		Try
			Dim StiletextValoreBig As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
			Dim StiletextValore As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

			Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader()
			' Repeat is set so the header appears on each page of the section, and 60 units of
			' height are reserved for it.
			Header.Repeat = True
			Header.Height = 60

			'Logo
			Dim Percorso As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathImagesAzienda, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
			' A missing logo file is not treated as an error: the image block is skipped, and the
			' text keeps its fixed position at x = 245.
			If File.Exists(Percorso) Then
				Dim image As New Siberix.Graphics.Image(Percorso)
				Dim imageReport As Siberix.Report.IImage = Header.AddImage(image, 10, 10)
				imageReport.Width = New Siberix.Report.FixedWidth(110)
				imageReport.Height = New Siberix.Report.FixedHeight(64)
			End If

			' The company name and the address lines are fixed strings in this method; only the
			' "Sede Legale" label depends on the dictionary.
			Dim TextElement As Siberix.Report.Text.IText = Header.AddText(245, 12)
			TextElement.Style = StiletextValoreBig
			TextElement.Alignment = Siberix.Report.TextAlignment.Left
			TextElement.AddContent("Ditta Esempio S.r.l.")

			TextElement = Header.AddText(245, 22)
			TextElement.Style = StiletextValore
			TextElement.Alignment = Siberix.Report.TextAlignment.Left

			' The address block is built as one string, with its parts joined by
			' Environment.NewLine, and added to the text element in one AddContent call.
			Dim Content As String = ""
			If Language.ContainsKey("htpdoc_sedelegale") Then
				Content = Content & Language("htpdoc_sedelegale")
			Else
				Content = Content & "Sede Legale"
			End If
			Content = Content & ": Via Esempio, 1 00000 Esempio"
			Content = Content & System.Environment.NewLine & "C.F. e P.IVA: 00000000000"
			Content = Content & System.Environment.NewLine & "Tel:  +39/000/0000000"
			Content = Content & System.Environment.NewLine & "Fax:  +39/000/0000001"
			Content = Content & System.Environment.NewLine & "Mail: amministrazione@ditta.example"

			TextElement.AddContent(Content)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Sets up a 20-unit repeating footer that holds a light-gray rule, and assigns page numbering
	''' to the whole section.
	''' </summary>
	Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
		Try
			Dim StiletextTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
			Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
			Footer.Repeat = True
			Footer.Height = 20

			' An empty table, used only for its light-gray top border, draws a rule across the
			' footer starting at x 10 with a width of 575.
			Dim DividerFooter As Siberix.Report.Table.ITable = Footer.AddTable(10, 0)
			DividerFooter.Width = New FixedWidth(575)
			DividerFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Dim paging As New Siberix.Report.Section.PageNumbering
			' The page numbering fills {0} and {1} into the template; for example, the second of
			' three pages reads "Pagina 2 di 3".
			paging.Template = "Pagina {0} di {1}"
			paging.Style = StiletextTitolo
			paging.OffsetY = 9
			paging.Continue = False
			paging.SkipFirst = False
			Section.PageNumbering = paging

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Loads the invoice holder (IntestatarioOriginale), builds the full-width main table and fills
	''' it. PDF_Dati runs first because it fills ListaImponibili with one taxable total per VAT
	''' code; PDF_TabellaFooter runs second and reads those totals. If the holder comes back with a
	''' blank Codice, the method throws into its own catch and the container stays empty, so the PDF
	''' holds only the page header and footer.
	''' </summary>
	Private Sub PDF_DatiDoc(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)
		Try
			' Holder, billing customer and shipping customer are all loaded with the same mode
			' (Predefinito) and flags. The holder's Indirizzi list is what the shipping box falls
			' back to.
			Dim Intestatario As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinito, False, True, False, False, False)
			If CStr(Intestatario.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

			' The main table receives two rows in order: the header-and-lines row from PDF_Dati,
			' then the totals row from PDF_TabellaFooter.
			Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable
			TablePrincipale.Width = New RelativeWidth(100)
			TablePrincipale.Spacings.Top = 20
			TablePrincipale.Spacings.Right = 20
			TablePrincipale.Spacings.Left = 20
			TablePrincipale.Spacings.Bottom = 5

			' Keyed by CodiceIva with Decimal taxable totals. It is created empty for each invoice
			' and passed ByRef, so the lines loop and the footer work on the same instance.
			Dim ListaImponibili As New Hashtable
			PDF_Dati(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)
			PDF_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Adds one row with one cell to the main table and nests TableDati in it. The invoice header
	''' block goes into TableDati's Header, which is set to repeat; the item lines go into its rows
	''' below.
	''' </summary>
	Private Sub PDF_Dati(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
		Try
			Dim TableRow As Siberix.Report.Table.IRow = TablePrincipale.AddRow()

			'Cell Sinistra 
			Dim TableCell As Siberix.Report.Table.ICell = TableRow.AddCell
			'Dati Documento
			Dim TableDati As Siberix.Report.Table.ITable = TableCell.AddTable
			TableDati.Spacings.All = 0
			' Intestazione must run first: it builds TableDati.Header, while RigheDoc adds the row
			' underneath and fills ListaImponibili.
			PDF_DatiDoc_Intestazione(DBData, TableDati, TestataFattura, Intestatario)
			PDF_DatiDoc_RigheDoc(DBData, TableDati, TestataFattura, ListaImponibili, Intestatario)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Builds the invoice header block inside the repeating header cell of the given table. The
	''' block holds a title cell and boxed billing and shipping addresses, then a second table of
	''' labelled fields in two bands: number, date, customer, causale, VAT number and tax code; then
	''' payment, delivery and shipping method, net weight and gross weight. Labels use the 5-point
	''' style and values the 8-point style. Borders are set cell by cell, so each box closes only
	''' where its band starts or ends.
	''' </summary>
	Private Sub PDF_DatiDoc_Intestazione(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
		Try
			Dim StiletextNumFatt As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
			Dim StiletextTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
			Dim StiletextTitoloCol As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
			Dim StiletextValore As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
			Dim StiletextValoreSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

			' The block is written into the table's Header, which is set to repeat, rather than
			' into a row, so it sits above the lines wherever the lines table continues onto
			' another page.
			Dim TableHeader As Siberix.Report.Table.IHeader = TablePrincipale.Header
			TableHeader.Repeat = True
			Dim TableCellHeader As Siberix.Report.Table.ICell = TableHeader.AddCell
			Dim TableDati As Siberix.Report.Table.ITable = TableCellHeader.AddTable

			'intestazione fattura, cliente fatturazione, spedizione
			Dim Fattura As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""

			Dim TableRow As Siberix.Report.Table.IRow = TableDati.AddRow
			Dim TableCell As Siberix.Report.Table.ICell = TableRow.AddCell
			' The title takes 40% of the row and the address boxes take 60%, split 50/50 between
			' billing and shipping.
			TableCell.Width = New Siberix.Report.RelativeWidth(40)

			Dim TableTitolo As Siberix.Report.Table.ITable = TableCell.AddTable
			Dim TableRowTitolo As Siberix.Report.Table.IRow = TableTitolo.AddRow
			Dim TableCellTitolo As Siberix.Report.Table.ICell = TableRowTitolo.AddCell
			TableCellTitolo.Width = New Siberix.Report.RelativeWidth(100)
			TableCellTitolo.Paddings.Top = 25
			TableCellTitolo.Paddings.Left = 3
			Dim text = TableCellTitolo.AddText
			text.Alignment.Horizontal = 0
			text.Alignment.Vertical = Siberix.Report.Alignment.Bottom

			text.Style = StiletextNumFatt
			' Causale type "N" is checked before the PreFattura flag, so a pre-invoice with a
			' credit-note causale is titled as a credit note. Otherwise PreFattura selects the
			' pre-invoice title, and all remaining cases get the invoice title.
			If Fattura = "N" Then
				If Language.ContainsKey("htpdoc_notaaccredito") Then
					text.AddContent(Language("htpdoc_notaaccredito"))
				Else
					text.AddContent("NOTA ACCREDITO")
				End If
			Else
				If TestataFattura.PreFattura Then
					If Language.ContainsKey("htpdoc_prefatturavendita") Then
						text.AddContent(Language("htpdoc_prefatturavendita"))
					Else
						text.AddContent("PREFATTURA VENDITA")
					End If
				Else
					If Language.ContainsKey("htpdoc_fatturavendita") Then
						text.AddContent(Language("htpdoc_fatturavendita"))
					Else
						text.AddContent("FATTURA VENDITA")
					End If
				End If
			End If

			' The billing customer is loaded separately from the holder. A blank Codice throws
			' here and ends the rest of the header block through the catch at the end of this
			' method.
			Dim ClienteFatturazione As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinito, False, True, False, False, False)
			If CStr(ClienteFatturazione.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
			Dim ClienteSpedizione As New FunzioniElementi.AnagraficaElementi
			' RifClieSped counts as a single reference only when it contains no comma. With a list
			' such as "A,B", ClienteSpedizione stays the newly created structure, and the shipping
			' box below uses the holder's data instead. A single reference that loads with a blank
			' Codice falls back to the billing customer.
			If TestataFattura.RifClieSped.Split(",").Count = 1 Then
				ClienteSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinito, False, True, False, False, False)
				If CStr(ClienteSpedizione.Codice & "").Trim = "" Then
					ClienteSpedizione = ClienteFatturazione
				End If
			End If

			' The 60% cell holds a two-row table: the small labels with top borders first, then
			' the two addresses below, each box 50% wide.
			TableCell = TableRow.AddCell
			TableCell.Width = New Siberix.Report.RelativeWidth(60)

			TableTitolo = TableCell.AddTable
			TableRowTitolo = TableTitolo.AddRow
			TableCellTitolo = TableRowTitolo.AddCell
			TableCellTitolo.Paddings.Vertical = 2
			TableCellTitolo.Paddings.Horizontal = 3
			TableCellTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCellTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCellTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCellTitolo.Width = New Siberix.Report.RelativeWidth(50)
			Dim line As Siberix.Report.Text.IText = TableCellTitolo.AddText
			line.Alignment.Horizontal = 0
			line.Style = StiletextValoreSmall
			If Language.ContainsKey("htpdoc_indirizzofatturazione") Then
				line.AddContent(Language("htpdoc_indirizzofatturazione"))
			Else
				line.AddContent("indirizzo fatturazione")
			End If

			TableCellTitolo = TableRowTitolo.AddCell
			TableCellTitolo.Paddings.Vertical = 2
			TableCellTitolo.Paddings.Horizontal = 3
			TableCellTitolo.Width = New Siberix.Report.RelativeWidth(50)
			TableCellTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCellTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			line = TableCellTitolo.AddText
			line.Alignment.Horizontal = 0
			line.Style = StiletextValoreSmall
			If Language.ContainsKey("htpdoc_indirizzospedizione") Then
				line.AddContent(Language("htpdoc_indirizzospedizione"))
			Else
				line.AddContent("indirizzo spedizione")
			End If

			TableRowTitolo = TableTitolo.AddRow()
			TableCellTitolo = TableRowTitolo.AddCell
			TableCellTitolo.Paddings.Vertical = 2
			TableCellTitolo.Paddings.Horizontal = 3
			TableCellTitolo.Width = New Siberix.Report.RelativeWidth(50)
			TableCellTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCellTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			line = TableCellTitolo.AddText
			line.Alignment.Horizontal = 0
			line.Style = StiletextValore
			' With an address key above 0, the box shows the name, street and number, postcode
			' with place and province, then the country. With IndirizzoClieFatt at 0 or below,
			' only the billing customer's company name is shown.
			If TestataFattura.IndirizzoClieFatt > 0 Then
				Dim indirizzoFatturazione As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)
				Dim IndirizzoFatt As String = ClienteFatturazione.RagioneSociale & System.Environment.NewLine
				IndirizzoFatt = IndirizzoFatt & indirizzoFatturazione.Via & ", " & indirizzoFatturazione.Civico & System.Environment.NewLine
				IndirizzoFatt = IndirizzoFatt & indirizzoFatturazione.CAP & " " & indirizzoFatturazione.Localita & " " & indirizzoFatturazione.Provincia & System.Environment.NewLine
				' The country line is the an_nazioni DESCRIZIONE for the address's Nazione code;
				' appending "" guards against a Nothing result.
				IndirizzoFatt = IndirizzoFatt & Utility.GetCodeValue(DBData, "an_nazioni", indirizzoFatturazione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
				line.AddContent(IndirizzoFatt)
			Else
				Dim IndirizzoFatt As String = ClienteFatturazione.RagioneSociale
				line.AddContent(IndirizzoFatt)
			End If

			TableCellTitolo = TableRowTitolo.AddCell
			TableCellTitolo.Paddings.Vertical = 2
			TableCellTitolo.Paddings.Horizontal = 3
			TableCellTitolo.Width = New Siberix.Report.RelativeWidth(50)
			TableCellTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			line = TableCellTitolo.AddText
			line.Alignment.Horizontal = 0
			line.Style = StiletextValore
			' Uses the same single-reference test as above. ClienteSpedizione is printed at
			' IndirizzoClieSped only when RifClieSped has no comma and the key is above 0; after
			' the fallback this may be the billing customer. Otherwise the first entry of the
			' holder's Indirizzi list is used. When that list is empty, only the holder's name and
			' a line break are printed.
			If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then
				Dim indirizzoSpedizione As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieSped)
				Dim IndirizzoFatt As String = ClienteSpedizione.RagioneSociale & System.Environment.NewLine
				IndirizzoFatt = IndirizzoFatt & indirizzoSpedizione.Via & ", " & indirizzoSpedizione.Civico & System.Environment.NewLine
				IndirizzoFatt = IndirizzoFatt & indirizzoSpedizione.CAP & " " & indirizzoSpedizione.Localita & " " & indirizzoSpedizione.Provincia & System.Environment.NewLine
				IndirizzoFatt = IndirizzoFatt & Utility.GetCodeValue(DBData, "an_nazioni", indirizzoSpedizione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
				line.AddContent(IndirizzoFatt)
			Else
				If Intestatario.Indirizzi.Count > 0 Then
					Dim indirizzoSpedizione As FunzioniElementi.AnagraficaIndirizzo = Intestatario.Indirizzi(0)

					Dim IndirizzoFatt As String = Intestatario.RagioneSociale & System.Environment.NewLine
					IndirizzoFatt = IndirizzoFatt & indirizzoSpedizione.Via & ", " & indirizzoSpedizione.Civico & System.Environment.NewLine
					IndirizzoFatt = IndirizzoFatt & indirizzoSpedizione.CAP & " " & indirizzoSpedizione.Localita & " " & indirizzoSpedizione.Provincia & System.Environment.NewLine
					IndirizzoFatt = IndirizzoFatt & Utility.GetCodeValue(DBData, "an_nazioni", indirizzoSpedizione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
					line.AddContent(IndirizzoFatt)

				Else
					Dim IndirizzoFatt As String = Intestatario.RagioneSociale & System.Environment.NewLine
					line.AddContent(IndirizzoFatt)
				End If
			End If

			' A second table in the same header cell, stacked below the title and the addresses.
			' Each band is a label row followed by a value row, and the relative widths add up to
			' 100: 15+15+15+25+15+15 and 23+22+25+15+15.
			TableDati = TableCellHeader.AddTable
			TableRow = TableDati.AddRow

			'Numero Fattura
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValoreSmall
			If Fattura = "N" Then
				If Language.ContainsKey("htpdoc_numeronota") Then
					text.AddContent(Language("htpdoc_numeronota"))
				Else
					text.AddContent("NUMERO NOTA")
				End If
			Else
				If Language.ContainsKey("htpdoc_numerofattura") Then
					text.AddContent(Language("htpdoc_numerofattura"))
				Else
					text.AddContent("NUMERO FATTURA")
				End If
			End If

			'Data Fattura
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValoreSmall
			If Fattura = "N" Then
				If Language.ContainsKey("htpdoc_datanota") Then
					text.AddContent(Language("htpdoc_datanota"))
				Else
					text.AddContent("DATA NOTA")
				End If
			Else
				If Language.ContainsKey("htpdoc_datafattura") Then
					text.AddContent(Language("htpdoc_datafattura"))
				Else
					text.AddContent("DATA FATTURA")
				End If
			End If

			'Cliente
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValoreSmall
			If Language.ContainsKey("htpdoc_cliente") Then
				text.AddContent(Language("htpdoc_cliente"))
			Else
				text.AddContent("CLIENTE")
			End If

			'CausaleTesto
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(25)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValoreSmall
			If Language.ContainsKey("htpdoc_causale") Then
				text.AddContent(Language("htpdoc_causale"))
			Else
				text.AddContent("CAUSALE")
			End If

			'Partita iva
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValoreSmall
			If Language.ContainsKey("htpdoc_partitaiva") Then
				text.AddContent(Language("htpdoc_partitaiva"))
			Else
				text.AddContent("P.IVA")
			End If

			'Codice fiscale
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValoreSmall
			If Language.ContainsKey("htpdoc_codicefiscale") Then
				text.AddContent(Language("htpdoc_codicefiscale"))
			Else
				text.AddContent("COD.FIS.")
			End If

			'DatiNumeroFattura
			TableRow = TableDati.AddRow

			'Numero Fattura
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextTitoloCol
			' Numbers that start with "13" are printed without those two characters and without
			' leading zeros: "130045" becomes "0045", then 45. If the remainder is empty or not
			' all digits, Integer.Parse throws and the catch ends the header block. All other
			' numbers print as stored.
			If TestataFattura.NumeroFattura.StartsWith("13") Then
				text.AddContent(Integer.Parse(TestataFattura.NumeroFattura.Remove(0, 2)).ToString)
			Else
				text.AddContent(TestataFattura.NumeroFattura)
			End If

			'Data Fattura
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextTitoloCol
			' DataFattura is stored as yyyyMMdd text and printed as dd/MM/yyyy. It is parsed only
			' when Utility.IsDate returns True; otherwise a single space is written.
			If Utility.IsDate(TestataFattura.DataFattura) Then
				text.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
			Else
				text.AddContent(" ")
			End If

			'Cliente
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValore
			' The cell shows the holder code stored on the invoice, not a name.
			text.AddContent(TestataFattura.IntestatarioOriginale)

			'CausaleTesto
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(25)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValore
			' The causale description is looked up only for a non-blank code; a blank code leaves
			' this cell with an empty text element, while the neighbouring cells write a space.
			If CStr(TestataFattura.Causale & "").Trim <> "" Then
				text.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
			End If

			'partita Iva
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValore
			' A value of "0" is treated like an empty VAT number and replaced by a space; the tax
			' code below follows the same rule.
			If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
				text.AddContent(Intestatario.PartitaIVA)
			Else
				text.AddContent(" ")
			End If

			'Codice Fiscale
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValore
			If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
				text.AddContent(Intestatario.CodiceFiscale)
			Else
				text.AddContent(" ")
			End If

			'Modalità di pagamento
			TableRow = TableDati.AddRow

			'modalità di pagamento
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(23)
			TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValoreSmall
			If Language.ContainsKey("htpdoc_modalitapagamento") Then
				text.AddContent(Language("htpdoc_modalitapagamento"))
			Else
				text.AddContent("MODALITA' DI PAGAMENTO")
			End If

			'modalità di consegna
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(22)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValoreSmall
			If Language.ContainsKey("htpdoc_modalitaconsegna") Then
				text.AddContent(Language("htpdoc_modalitaconsegna"))
			Else
				text.AddContent("MODALITA CONSEGNA")
			End If

			'Modalita spedizione
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(25)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValoreSmall
			If Language.ContainsKey("htpdoc_modalitaspedizione") Then
				text.AddContent(Language("htpdoc_modalitaspedizione"))
			Else
				text.AddContent("MODALITA SPEDIZIONE")
			End If

			'Peso netto
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValoreSmall
			If Language.ContainsKey("htpdoc_pesonetto") Then
				text.AddContent(Language("htpdoc_pesonetto"))
			Else
				text.AddContent("PESO NETTO")
			End If

			'Peso lordo
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValoreSmall
			If Language.ContainsKey("htpdoc_pesolordo") Then
				text.AddContent(Language("htpdoc_pesolordo"))
			Else
				text.AddContent("PESO LORDO")
			End If

			'Modalità di pagamento
			TableRow = TableDati.AddRow

			'modalità di pagamento
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(23)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValore
			' Appending "" before Trim lets a Nothing payment code count as blank instead of
			' failing.
			If CStr(TestataFattura.ModalitaPagamento & "").Trim <> "" Then
				text.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
			Else
				text.AddContent(" ")
			End If

			'modalità di consegna
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(22)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValore
			If CStr(TestataFattura.ModalitaConsegna & "").Trim <> "" Then
				text.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
			Else
				text.AddContent(" ")
			End If

			'Modalita spedizione
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(25)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextValore
			If CStr(TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
				text.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
			Else
				text.AddContent(" ")
			End If

			'Peso netto
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextValore
			' A weight is printed with two decimals and a KG suffix only when it is above zero;
			' zero or a negative value prints a space.
			If TestataFattura.PesoNetto > 0 Then
				text.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
			Else
				text.AddContent(" ")
			End If

			'Peso lordo
			TableCell = TableRow.AddCell
			TableCell.Paddings.Vertical = 2
			TableCell.Paddings.Horizontal = 3
			TableCell.Width = New Siberix.Report.RelativeWidth(15)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			text = TableCell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextValore
			' The gross weight printed is PesoLordo plus PesoPallet, e.g. 120.5 + 25 gives "145.50
			' KG". Only PesoLordo is tested, so a pallet weight with no gross weight prints
			' nothing.
			If TestataFattura.PesoLordo > 0 Then
				text.AddContent((TestataFattura.PesoLordo + TestataFattura.PesoPallet).ToString("N2") & " KG")
			Else
				text.AddContent(" ")
			End If

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Adds the lines row to TableDati. It holds a nested table with a top border that receives, in
	''' order: the column header, all note, DDT, reference, line and down-payment rows, the
	''' continuation divider, and a final empty bordered row. When this method returns,
	''' ListaImponibili holds every line's contribution, ready for the footer.
	''' </summary>
	Private Sub PDF_DatiDoc_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
		Try
			Dim TableRow As Siberix.Report.Table.IRow = TablePrincipale.AddRow
			Dim TableCell As Siberix.Report.Table.ICell = TableRow.AddCell

			'Dati righe Documento
			Dim Table As Siberix.Report.Table.ITable = TableCell.AddTable
			Table.Spacings.Vertical = 3
			Table.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

			PDF_DatiDoc_RigheDoc_Header(Table)
			' The named arguments pass the same Hashtable on as ElencoImponibili; the taxable
			' totals are accumulated only inside that call.
			PDF_DatiDoc_RigheDoc_Dati(DBData, Table, TestataFattura, ElencoImponibili:=ListaImponibili, Intestatario:=Intestatario)

			PDF_Divider(Table, TestataFattura)

			'frecce di continuo totale e in testa al totale
			TableRow = Table.AddRow
			' The closing row repeats the seven column widths used by every row of this table
			' (50/5/10/10/10/10/5), so its left, right and bottom borders line up with the column
			' lines above and close the grid. The first cell holds a group with a stretcher whose
			' Clearance is 55.
			TableCell = TableRow.AddCell
			TableCell.Width = New RelativeWidth(50)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Dim group As Siberix.Report.IGroup = TableCell.AddGroup
			Dim stretcher As Siberix.Report.IStretcher = group.AddStretcher
			stretcher.Clearance = 55

			TableCell = TableRow.AddCell
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Width = New RelativeWidth(5)
			TableCell = TableRow.AddCell
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Width = New RelativeWidth(10)
			TableCell = TableRow.AddCell
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Width = New RelativeWidth(10)
			TableCell = TableRow.AddCell
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Width = New RelativeWidth(10)
			TableCell = TableRow.AddCell
			TableCell.Width = New RelativeWidth(10)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell = TableRow.AddCell
			TableCell.Width = New RelativeWidth(5)
			TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Fills the repeating header of the lines table with the seven column titles in 8-point bold
	''' on a coloured background. The widths 50/5/10/10/10/10/5 define the grid that every row
	''' builder below repeats. Changing a column here means changing it in each of those builders,
	''' or the borders stop lining up.
	''' </summary>
	Private Sub PDF_DatiDoc_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
		Try
			Dim StiletextRigheDoc As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
			Dim ColoreTestata As Siberix.Graphics.SolidColorBrush = New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(217, 152, 152))
			Dim TableHeader As Siberix.Report.Table.IHeader = TablePrincipale.Header
			TableHeader.Repeat = True

			Dim Cell As Siberix.Report.Table.ICell = TableHeader.AddCell
			Dim Table As Siberix.Report.Table.ITable = Cell.AddTable
			Table.Spacings.All = 0

			Dim text As Siberix.Report.Text.IText

			Dim Row As Siberix.Report.Table.IRow = Table.AddRow
			Cell = Row.AddCell
			Cell.Background.Brush = ColoreTestata
			Cell.Width = New RelativeWidth(50)
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextRigheDoc
			If Language.ContainsKey("htpdoc_articolo") Then
				text.AddContent(Language("htpdoc_articolo"))
			Else
				text.AddContent("articolo")
			End If

			Cell = Row.AddCell
			Cell.Background.Brush = ColoreTestata
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(5)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 1
			text.Style = StiletextRigheDoc
			' "um" is the only column title that has no dictionary key.
			text.AddContent("um")

			Cell = Row.AddCell
			Cell.Background.Brush = ColoreTestata
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(10)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 1
			text.Style = StiletextRigheDoc
			If Language.ContainsKey("htpdoc_quantita") Then
				text.AddContent(Language("htpdoc_quantita"))
			Else
				text.AddContent("quantità")
			End If

			Cell = Row.AddCell
			Cell.Background.Brush = ColoreTestata
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(10)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 1
			text.Style = StiletextRigheDoc
			If Language.ContainsKey("htpdoc_prezzo") Then
				text.AddContent(Language("htpdoc_prezzo"))
			Else
				text.AddContent("prezzo")
			End If

			Cell = Row.AddCell
			Cell.Background.Brush = ColoreTestata
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(10)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 1
			text.Style = StiletextRigheDoc
			If Language.ContainsKey("htpdoc_sconti") Then
				text.AddContent(Language("htpdoc_sconti"))
			Else
				text.AddContent("sconti")
			End If

			Cell = Row.AddCell
			Cell.Background.Brush = ColoreTestata
			Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(10)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 1
			text.Style = StiletextRigheDoc
			If Language.ContainsKey("htpdoc_importonetto") Then
				text.AddContent(Language("htpdoc_importonetto"))
			Else
				text.AddContent("importo netto")
			End If

			Cell = Row.AddCell
			Cell.Background.Brush = ColoreTestata
			Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(5)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 1
			text.Style = StiletextRigheDoc
			If Language.ContainsKey("htpdoc_iva") Then
				text.AddContent(Language("htpdoc_iva"))
			Else
				text.AddContent("iva")
			End If

			TableHeader.Repeat = True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Draws the DDT reference row that precedes the lines of each transport document. The DDT
	''' header is loaded by key through a new FunzioniDDTVendita helper, and its number and date go
	''' into the 50-wide cell, e.g. "Nostra DDT:  &lt;number&gt; Del dd/MM/yyyy" with the fallback
	''' labels. The other six cells hold only borders and empty text, so the grid continues. A key
	''' that loads with Chiave 0 or below throws before any row is added.
	''' </summary>
	Private Sub PDF_DatiDoc_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ChiaveDDT As Integer)
		Try
			Dim FunzioniDDT As New FunzioniDDTVendita(Login)
			Dim TestataDDT As New FunzioniDDTVendita.TestataDDTVendita
			TestataDDT = FunzioniDDT.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
			If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")

			' The font starts as italic 8 point, then Bold is set on it as well, so DDT references
			' appear in bold italic, unlike the plain italic reference rows.
			Dim StiletextRigheDoc As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
			StiletextRigheDoc.Font.Bold = True

			Dim Row As Siberix.Report.Table.IRow = Table.AddRow
			Dim Cell As Siberix.Report.Table.ICell
			Dim text As Siberix.Report.Text.IText

			Cell = Row.AddCell
			Cell.Width = New RelativeWidth(50)
			Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Paddings.Top = 8
			Cell.Paddings.Bottom = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextRigheDoc
			Dim ContentRifDDT As String = ""
			If Language.ContainsKey("htpdoc_riferimentiddt") Then
				ContentRifDDT = Language("htpdoc_riferimentiddt")
			Else
				ContentRifDDT = "Nostra DDT"
			End If
			ContentRifDDT = ContentRifDDT & ": "
			' A space follows ": " before the number, so the text has two spaces between the label
			' and the number.
			ContentRifDDT = ContentRifDDT & " " & TestataDDT.NumeroDDT & " "
			If Language.ContainsKey("htpdoc_del") Then
				ContentRifDDT = ContentRifDDT & Language("htpdoc_del")
			Else
				ContentRifDDT = ContentRifDDT & "Del"
			End If
			' DataDDT is parsed without an IsDate check. A value not in yyyyMMdd form throws here,
			' after the row and its first cell already exist, and the catch leaves that partial
			' row in the table.
			ContentRifDDT = ContentRifDDT & " " & Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
			text.AddContent(ContentRifDDT)

			Cell = Row.AddCell
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(5)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 1
			text.Style = StiletextRigheDoc
			text.AddContent(" ")

			Cell = Row.AddCell
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(10)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextRigheDoc
			text.AddContent("")

			Cell = Row.AddCell
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(10)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextRigheDoc
			text.AddContent("")

			Cell = Row.AddCell
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(10)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextRigheDoc
			text.AddContent("")

			Cell = Row.AddCell
			Cell.Width = New RelativeWidth(10)
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextRigheDoc
			text.AddContent("")

			Cell = Row.AddCell
			Cell.Width = New RelativeWidth(5)
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextRigheDoc
			text.AddContent("")

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Draws the italic reference row, written when a line's Riferimenti or DataRiferimenti differs
	''' from the previous line's. The text is the label and ": ", then the reference. When
	''' Utility.IsDate accepts DataRiferimenti, " del dd/MM/yyyy" follows. With a blank Riferimenti
	''' only the label is written, even when the date changed, because the date is added only inside
	''' the non-blank branch.
	''' </summary>
	Private Sub PDF_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
		Try
			Dim StiletextRigheDoc As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

			Dim Row As Siberix.Report.Table.IRow = Table.AddRow
			Dim Cell As Siberix.Report.Table.ICell
			Dim text As Siberix.Report.Text.IText

			Cell = Row.AddCell
			Cell.Width = New RelativeWidth(50)
			Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Paddings.Top = 8
			Cell.Paddings.Bottom = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextRigheDoc
			Dim ContentRifDDT As String = ""
			If Language.ContainsKey("htpdoc_riferimenti") Then
				ContentRifDDT = Language("htpdoc_riferimenti")
			Else
				ContentRifDDT = "Riferimenti"
			End If
			ContentRifDDT = ContentRifDDT & ": "

			If CStr(RigaFattura.Riferimenti & "").Trim <> "" Then
				ContentRifDDT = ContentRifDDT & RigaFattura.Riferimenti
				' Together with the " del " added below, this leaves two spaces between the
				' reference and "del".
				ContentRifDDT = ContentRifDDT & " "
				If Utility.IsDate(RigaFattura.DataRiferimenti) Then
					ContentRifDDT = ContentRifDDT & " del " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
				End If
			End If
			text.AddContent(ContentRifDDT)

			Cell = Row.AddCell
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(5)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 1
			text.Style = StiletextRigheDoc
			text.AddContent(" ")

			Cell = Row.AddCell
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(10)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextRigheDoc
			text.AddContent("")

			Cell = Row.AddCell
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(10)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextRigheDoc
			text.AddContent("")

			Cell = Row.AddCell
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Width = New RelativeWidth(10)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextRigheDoc
			text.AddContent("")

			Cell = Row.AddCell
			Cell.Width = New RelativeWidth(10)
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextRigheDoc
			text.AddContent("")

			Cell = Row.AddCell
			Cell.Width = New RelativeWidth(5)
			Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Paddings.Vertical = 3
			Cell.Paddings.Horizontal = 3
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			text = Cell.AddText
			text.Alignment.Horizontal = 2
			text.Style = StiletextRigheDoc
			text.AddContent("")

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Fills the lines table in a fixed order: header notes, then each invoice line, then footer
	''' notes, then down-payment rows. Each line is preceded by its DDT and reference rows when they
	''' change and followed by its own note rows. While looping over the lines, each line's rounded
	''' amount is added to ElencoImponibili under its VAT code. Every row built here has seven cells
	''' with the header's widths; note and down-payment rows put text only in the first cell.
	''' </summary>
	Private Sub PDF_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
		Try

			'Recupero le righe della fattura
			Dim Prodotti As New FunzioniProdotti(Login)
			' A plain 8-point style shared by note, line and down-payment rows; DDT and reference
			' rows use their own italic styles.
			Dim StiletextRigheDoc As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

			'Gestione Note iniziali
			Dim Row As Siberix.Report.Table.IRow
			Dim Cell As Siberix.Report.Table.ICell
			Dim text As Siberix.Report.Text.IText

			' One list serves both note loops: the first pass keeps POSIZIONE "TESTATA" and the
			' second keeps "FONDO". Both passes require FATTURA to read "true" after trimming, in
			' any letter case, so notes flagged otherwise do not reach the PDF. Within each group,
			' notes keep the order of this list.
			Dim ListaNote As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Tutto, PWKernel.FunzioniCommenti.NoteDaRecuperare.TestataFattura)
			For Each NotaFinale As PWKernel.FunzioniCommenti.Nota In ListaNote
				If (NotaFinale.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso CStr(NotaFinale.CampiCodice("FATTURA") & "").Trim.ToLower = "true" Then
					'aggiunta commento
					Row = Table.AddRow()
					Cell = Row.AddCell
					Cell.Width = New RelativeWidth(50)
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Paddings.Vertical = 3
					Cell.Paddings.Horizontal = 3
					Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
					text = Cell.AddText
					text.Alignment.Horizontal = 0
					text.Style = StiletextRigheDoc
					text.AddContent(NotaFinale.Nota)

					Cell = Row.AddCell
					Cell.Paddings.Vertical = 3
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(5)

					Cell = Row.AddCell
					Cell.Paddings.Vertical = 3
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Paddings.Vertical = 3
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Paddings.Vertical = 3
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Paddings.Vertical = 3
					Cell.Width = New RelativeWidth(10)
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

					Cell = Row.AddCell
					Cell.Paddings.Vertical = 3
					Cell.Width = New RelativeWidth(5)
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				End If
			Next

			'gestione righe fattura
			Dim SuffissoDDT As String = "", SuffissoRiferimenti As String = "", SuffissoDataRiferimenti As Integer = 0
			' The three Suffisso variables hold the previous line's values, so DDT and reference
			' rows are printed only when those values change. Lines are read with
			' ModalitaRestituzioneNota.SoloNote; RigaDettagliata later reads each line's
			' ListaNote.
			Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloNote, "", "")
			For Each RigaFattura As FunzioniFattureVendita.RigaFattura In ListaRighe
				' The DDT key is compared as text with the previous line's key. A change to a
				' positive key prints a DDT row; a change to 0 prints nothing but is remembered.
				' For example, keys 7, 7, 0, 9, 7 print DDT rows before the first, fourth and
				' fifth lines, because only the immediately previous key is compared.
				If SuffissoDDT <> RigaFattura.ChiaveDDT.ToString Then
					SuffissoDDT = RigaFattura.ChiaveDDT.ToString
					If Integer.Parse(SuffissoDDT) > 0 Then
						PDF_DatiDoc_RigheDoc_Dati_RiferimentiDDT(DBData, Table, CInt(SuffissoDDT))
					End If
				End If
				' With starting values "" and 0, the first line prints a reference row only if it
				' has a reference or a non-zero date. VB string comparison treats Nothing as "",
				' so a missing reference after a blank one prints nothing. For example, references
				' ORD1, ORD1, ORD2 with equal dates give rows before the first and third lines.
				If RigaFattura.Riferimenti <> SuffissoRiferimenti OrElse RigaFattura.DataRiferimenti <> SuffissoDataRiferimenti Then
					PDF_DatiDoc_RigheDoc_Dati_Riferimenti(Table, RigaFattura)
				End If
				' The reference and its date are stored after every line, whether or not a
				' reference row was printed.
				SuffissoRiferimenti = RigaFattura.Riferimenti
				SuffissoDataRiferimenti = RigaFattura.DataRiferimenti

				'creo riga su cui scrivere informazioni
				Row = Table.AddRow

				'Codice descrizione prodotto
				Cell = Row.AddCell
				Cell.Width = New RelativeWidth(50)
				Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Paddings.Top = 5
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
				text = Cell.AddText
				text.Alignment.Horizontal = 0
				text.Style = StiletextRigheDoc
				' TipoRiga decides the first cell. PrelevaMagazzino and NonPrelevaMagazzino lines
				' print "code - description". SoloNota, SoloRiferimenti and VenditaAlVolo lines
				' print only the description. Any other type leaves the text element empty.
				Select Case RigaFattura.TipoRiga
					Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.PrelevaMagazzino, TelnoVan.TelnoVan.TipoRigaCicloAttivo.NonPrelevaMagazzino
						text.AddContent(RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto)
					Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.SoloNota, TelnoVan.TelnoVan.TipoRigaCicloAttivo.SoloRiferimenti, TelnoVan.TelnoVan.TipoRigaCicloAttivo.VenditaAlVolo
						text.AddContent(RigaFattura.DescrizioneProdotto)

				End Select


				'Unità di misura
				Cell = Row.AddCell
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Width = New RelativeWidth(5)
				Cell.Paddings.Top = 5
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
				' Unit of measure and quantity appear only for PrelevaMagazzino and VenditaAlVolo.
				' For all other types, NonPrelevaMagazzino included, these two cells get no text
				' element at all.
				If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.PrelevaMagazzino _
				 OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VenditaAlVolo Then
					text = Cell.AddText
					text.Alignment.Horizontal = 1
					text.Style = StiletextRigheDoc
					text.AddContent(RigaFattura.UnitaMisura)
				End If

				'Quantità
				Cell = Row.AddCell
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Width = New RelativeWidth(10)
				Cell.Paddings.Top = 5
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
				If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.PrelevaMagazzino _
				  OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VenditaAlVolo Then
					text = Cell.AddText
					text.Alignment.Horizontal = 2
					text.Style = StiletextRigheDoc
					' Quantity precision comes from NumeroDecimaliQuantita; e.g. "N3" prints 2 as
					' 2.000 in the current culture.
					text.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))
				End If

				'Prezzo
				Cell = Row.AddCell
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Width = New RelativeWidth(10)
				Cell.Paddings.Top = 5
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
				text = Cell.AddText
				text.Alignment.Horizontal = 2
				text.Style = StiletextRigheDoc
				' Price, discounts, net amount and VAT code are left blank only for
				' SoloRiferimenti lines. Note lines still print a price, formatted with
				' NumeroDecimaliValori.
				If Not RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SoloRiferimenti Then
					text.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
				End If

				'Sconti
				Cell = Row.AddCell
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Width = New RelativeWidth(10)
				Cell.Paddings.Top = 5
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
				text = Cell.AddText
				text.Alignment.Horizontal = 2
				text.Style = StiletextRigheDoc
				If Not RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SoloRiferimenti Then
					Dim ContentSconti As String = ""
					' Only non-zero discounts are listed, separated by commas, each with a percent
					' sign. For example, Sconto1 10, Sconto2 0 and Sconto3 5 at 2 decimals print
					' "10.00%,5.00%". When all three are zero, the cell is empty.
					If RigaFattura.Sconto1 <> 0 Then
						ContentSconti = ContentSconti & RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
					End If
					If RigaFattura.Sconto2 <> 0 Then
						ContentSconti = ContentSconti & If(ContentSconti = "", "", ",") & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
					End If
					If RigaFattura.Sconto3 <> 0 Then
						ContentSconti = ContentSconti & If(ContentSconti = "", "", ",") & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
					End If
					text.AddContent(ContentSconti)
				End If

				'Importo Netto
				Cell = Row.AddCell
				Cell.Width = New RelativeWidth(10)
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Paddings.Top = 5
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
				text = Cell.AddText
				text.Alignment.Horizontal = 2
				text.Style = StiletextRigheDoc
				If Not RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SoloRiferimenti Then
					' The net amount is rounded to 2 places, then formatted with plain "N", which
					' uses the current culture's default number of decimals.
					text.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N"))
				End If

				'Codice Iva
				Cell = Row.AddCell
				Cell.Width = New RelativeWidth(5)
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Paddings.Top = 5
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
				text = Cell.AddText
				text.Alignment.Horizontal = 1
				text.Style = StiletextRigheDoc
				If Not RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SoloRiferimenti Then
					text.AddContent(RigaFattura.CodiceIva)
				End If

				'gestione imponibili
				If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) Then
					Dim OldTotaleImponibile As Decimal = CDec(ElencoImponibili.Item(RigaFattura.CodiceIva))
					OldTotaleImponibile = OldTotaleImponibile + Math.Round(RigaFattura.VaTot, 2)
					ElencoImponibili.Item(RigaFattura.CodiceIva) = OldTotaleImponibile
				Else
					Dim NewTotaleImponibile As Decimal = 0
					NewTotaleImponibile = Math.Round(RigaFattura.VaTot, 2)
					ElencoImponibili.Add(RigaFattura.CodiceIva, NewTotaleImponibile)
				End If

				' The line's own note rows follow it directly, before the next line's DDT or
				' reference row.
				PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(DBData, Table, RigaFattura)
			Next

			'gestione note finali
			Dim TestataNota As Boolean = True
			For Each NotaFinale As PWKernel.FunzioniCommenti.Nota In ListaNote
				If (NotaFinale.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso CStr(NotaFinale.CampiCodice("FATTURA") & "").Trim.ToLower = "true" Then
					'aggiunta commento
					Row = Table.AddRow
					' KeepSolid is set on each footer-note row; no other row in this table sets
					' it.
					Row.KeepSolid = True
					Cell = Row.AddCell
					Cell.Width = New RelativeWidth(50)
					Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					If TestataNota Then
						Cell.Paddings.Top = 50
						Cell.Paddings.Bottom = 3
						TestataNota = False
					Else
						Cell.Paddings.Vertical = 3
					End If
					Cell.Paddings.Horizontal = 3
					Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
					text = Cell.AddText
					text.Alignment.Horizontal = 0
					text.Style = StiletextRigheDoc
					text.AddContent(NotaFinale.Nota)

					Cell = Row.AddCell
					Cell.Paddings.Vertical = 3
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(5)

					Cell = Row.AddCell
					Cell.Paddings.Vertical = 3
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Paddings.Vertical = 3
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Paddings.Vertical = 3
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Paddings.Vertical = 3
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Paddings.Vertical = 3
					Cell.Width = New RelativeWidth(5)


				End If
			Next

			'righe acconto
			Dim strQuery As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
			' ODBC binds "?" placeholders by position, so the parameter name does not matter, only
			' the order. Each down-payment row of this invoice becomes the text "Già pagato con
			' acconto in data dd/MM/yyyy <amount>". These amounts are not added to
			' ElencoImponibili.
			Dim DBCommand As New OdbcCommand(strQuery, DBData)
			DBCommand.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
			Dim DBAdapter As New System.Data.Odbc.OdbcDataAdapter(DBCommand)
			Dim TabellaDT As New DataTable
			DBAdapter.Fill(TabellaDT)
			' Rows are iterated as Object and read by column name through late binding. DATA must
			' be yyyyMMdd text and VALORE must parse as a Decimal; otherwise the exception ends
			' the method, keeping the rows already added.
			For Each Riga As Object In TabellaDT.Rows
				Row = Table.AddRow
				Cell = Row.AddCell
				Cell.Width = New RelativeWidth(50)
				Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Paddings.Vertical = 3
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
				text = Cell.AddText
				text.Alignment.Horizontal = 0
				text.Style = StiletextRigheDoc
				text.AddContent("Già pagato con acconto in data " & Date.ParseExact(Riga("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & " " & Decimal.Parse(Riga("VALORE")).ToString("N"))

				Cell = Row.AddCell
				Cell.Paddings.Vertical = 3
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Width = New RelativeWidth(5)

				Cell = Row.AddCell
				Cell.Paddings.Vertical = 3
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Width = New RelativeWidth(10)

				Cell = Row.AddCell
				Cell.Paddings.Vertical = 3
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Width = New RelativeWidth(10)

				Cell = Row.AddCell
				Cell.Paddings.Vertical = 3
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Width = New RelativeWidth(10)

				Cell = Row.AddCell
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Paddings.Vertical = 3
				Cell.Width = New RelativeWidth(10)

				Cell = Row.AddCell
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Paddings.Vertical = 3
				Cell.Width = New RelativeWidth(5)
			Next


		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Prints a line's own notes directly under it, indented with a left padding of 8, in italic 7
	''' point. A note is kept only when RIPORTASUFATTURA reads "true" in any case and TIPONOTA is
	''' not NotaApprovvigionamento. The text goes through AddRichContent, not the plain AddContent
	''' used elsewhere, so it is treated as rich content.
	''' </summary>
	Private Sub PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
		Try
			Dim StiletextRigheDoc As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

			'Gestione Note
			Dim Row As Siberix.Report.Table.IRow
			Dim Cell As Siberix.Report.Table.ICell
			Dim text As Siberix.Report.Text.IText
			For Each NotaRiga As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
				' Prefixing "0" turns a blank TIPONOTA into "0" before the comparison with the
				' enum value. Through late binding the string is compared as a number, so "3"
				' becomes "03", which still compares as 3.
				If CStr(NotaRiga.CampiCodice("RIPORTASUFATTURA") & "").Trim.ToLower = "true" AndAlso ("0" & NotaRiga.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.NotaApprovvigionamento Then
					Row = Table.AddRow
					Cell = Row.AddCell
					Cell.Width = New RelativeWidth(50)
					Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Paddings.Right = 3
					Cell.Paddings.Left = 8
					Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
					text = Cell.AddText
					text.Alignment.Horizontal = 0
					text.Style = StiletextRigheDoc
					text.AddRichContent(NotaRiga.Nota)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(5)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(5)

				End If
			Next

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Adds a customs tariff row under a PrelevaMagazzino line when the holder's Nazione is a value
	''' other than 82. The product reference's tariff is used when the reference has a positive key
	''' and a non-blank tariff. Otherwise the product's own tariff is used if it is non-blank; with
	''' neither, no row is added. The reference text has a colon after "customs tariff"; the product
	''' text does not.
	''' </summary>
	Private Sub PDF_DatiDoc_RigheDoc_Dati_TariffaDogonale(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura, ByVal Intestatario As FunzioniElementi.AnagraficaElementi, ByVal Prodotto As PWKernel.FunzioniProdotti.Prodotto, ByVal Referenza As PWKernel.FunzioniProdotti.ReferenzaProdotto)
		Try
			If Intestatario.Nazione <> 82 AndAlso RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.PrelevaMagazzino Then

				Dim StiletextRigheDoc As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
				If Referenza.Chiave > 0 AndAlso CStr(Referenza.TariffaDoganale & "").Trim <> "" Then
					Dim Row As Siberix.Report.Table.IRow = Table.AddRow
					Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
					Cell.Width = New RelativeWidth(50)
					Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Paddings.Right = 3
					Cell.Paddings.Left = 10
					Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
					Dim text As Siberix.Report.Text.IText = Cell.AddText
					text.Alignment.Horizontal = 0
					text.Style = StiletextRigheDoc
					text.AddContent("customs tariff: " & Referenza.TariffaDoganale)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(5)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(5)

				ElseIf CStr(Prodotto.TariffaDoganale & "").Trim <> "" Then
					Dim Row As Siberix.Report.Table.IRow = Table.AddRow
					Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
					Cell.Width = New RelativeWidth(50)
					Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Paddings.Right = 3
					Cell.Paddings.Left = 10
					Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
					Dim text As Siberix.Report.Text.IText = Cell.AddText
					text.Alignment.Horizontal = 0
					text.Style = StiletextRigheDoc
					text.AddContent("customs tariff " & Prodotto.TariffaDoganale)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(5)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(10)

					Cell = Row.AddCell
					Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cell.Width = New RelativeWidth(5)

				End If
			End If

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Builds the content of the lines table's Divider: one centred line, with a top border, saying
	''' that the list continues on the next page. Only the table's Divider property receives it; no
	''' row is added to the table.
	''' </summary>
	Private Sub PDF_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)
		Try
			Dim StiletextRigheDoc As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
			Dim TableDivider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
			TableDivider.Inner = True
			Dim TableCell As Siberix.Report.Table.ICell = TableDivider.AddCell()
			Dim TableDati As Siberix.Report.Table.ITable = TableCell.AddTable
			TableDati.Spacings.All = 0
			TableDati.Paddings.All = 0

			'Aggiungo i titoli effetto
			Dim TableRow As Siberix.Report.Table.IRow = TableDati.AddRow()
			Dim TableTitolo As Siberix.Report.Table.ITable

			TableCell = TableRow.AddCell()
			TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
			Dim text = TableCell.AddText
			text.Style = StiletextRigheDoc
			text.Alignment = Siberix.Report.TextAlignment.Center
			text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")


			Dim FattureAperte As New FunzioniFattureVendita.TestataFatturaVendita
			FattureAperte.Chiave = -1

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Appends the totals row to the main table after the lines row. All the work happens in
	''' PDF_TabellaFooter_TotaleFattura, which receives ElencoImponibili ByVal; only the reference
	''' is copied, so it reads the same filled Hashtable.
	''' </summary>
	Private Sub PDF_TabellaFooter(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
		Try
			Dim StiletextRigheDoc As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
			Dim StiletextRigheDocSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
			'--------------------------------------------------------------------------------------------
			'Inizio Tabella Footer
			'--------------------------------------------------------------------------------------------
			PDF_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili:=ElencoImponibili, Intestatario:=Intestatario)
			'Fine Tabella Footer
			'--------------------------------------------------------------------------------------------

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Builds a totals row of fixed height 50 with four cells: 45 for the VAT summary, 30 for the
	''' due dates, 10 for the "totale" label and 15 for the amount. The VAT summary computes
	''' TotaleImposta, which then feeds both the computed due dates and the printed total, so it
	''' must be built first.
	''' </summary>
	Private Sub PDF_TabellaFooter_TotaleFattura(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
		Try
			Dim StiletextRigheDoc As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
			Dim StiletextRigheDocSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
			Dim StiletextRigheDocMicro As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
			Dim StiletextRigheDocTiny As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

			Dim Row As Siberix.Report.Table.IRow = Table.AddRow
			Row.Height = New FixedHeight(50)

			Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
			Cell.Width = New RelativeWidth(45)
			Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Paddings.Vertical = 1
			Cell.Paddings.Horizontal = 1
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

			' Nested VAT table: one row of 4-point titles (iva, imponibile, imposta), then one
			' 8-point row per VAT code, then the optional exemption row.
			Dim TableFinanziaria As Siberix.Report.Table.ITable = Cell.AddTable()
			Dim RowFinanziaria As Siberix.Report.Table.IRow = TableFinanziaria.AddRow()
			Dim CellFinanziaria As Siberix.Report.Table.ICell = RowFinanziaria.AddCell
			CellFinanziaria.Paddings.Vertical = 1
			CellFinanziaria.Paddings.Horizontal = 1
			CellFinanziaria.Width = New RelativeWidth(50)

			Dim text = CellFinanziaria.AddText
			text.Style = StiletextRigheDocMicro
			If Language.ContainsKey("htpdoc_iva") Then
				text.AddContent(Language("htpdoc_iva"))
			Else
				text.AddContent("iva")
			End If

			CellFinanziaria = RowFinanziaria.AddCell
			CellFinanziaria.Paddings.Vertical = 1
			CellFinanziaria.Paddings.Horizontal = 1
			CellFinanziaria.Width = New RelativeWidth(25)
			text = CellFinanziaria.AddText
			text.Alignment.Horizontal = 1
			text.Style = StiletextRigheDocMicro
			If Language.ContainsKey("htpdoc_imponibile") Then
				text.AddContent(Language("htpdoc_imponibile"))
			Else
				text.AddContent("imponibile")
			End If

			CellFinanziaria = RowFinanziaria.AddCell
			CellFinanziaria.Paddings.Vertical = 1
			CellFinanziaria.Paddings.Horizontal = 1
			CellFinanziaria.Width = New RelativeWidth(25)
			text = CellFinanziaria.AddText
			text.Alignment.Horizontal = 1
			text.Style = StiletextRigheDocMicro
			If Language.ContainsKey("htpdoc_imposta") Then
				text.AddContent(Language("htpdoc_imposta"))
			Else
				text.AddContent("imposta")
			End If

			Dim TotaleImposta As Decimal = 0

			If Not ElencoImponibili Is Nothing Then
				' A Hashtable enumerates in hash order, not insertion order, so VAT codes can
				' appear in any order. Entries with a blank key are skipped, and their amounts are
				' left out of TotaleImposta as well.
				For Each ListaImponibili As Object In ElencoImponibili
					If CStr(ListaImponibili.key.ToString & "").Trim <> "" Then
						RowFinanziaria = TableFinanziaria.AddRow()
						CellFinanziaria = RowFinanziaria.AddCell
						CellFinanziaria.Paddings.Vertical = 1
						CellFinanziaria.Paddings.Horizontal = 1
						CellFinanziaria.Width = New RelativeWidth(50)
						text = CellFinanziaria.AddText
						text.Alignment.Horizontal = 0
						text.Style = StiletextRigheDocSmall
						' When an_assogiva has a DESCRIZIONEAGGIUNTIVA for the code, the label is
						' rich content with "<br>" between "code - additional description" and the
						' DESCRIZIONE. Otherwise the label is plain "code - DESCRIZIONE".
						Dim DescrizioneTitolo As String = Utility.GetCodeValue(DBData, "an_assogiva", ListaImponibili.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
						If CStr(DescrizioneTitolo & "").Trim <> "" Then
							text.AddRichContent(ListaImponibili.key.ToString & " - " & DescrizioneTitolo & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", ListaImponibili.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
						Else
							text.AddContent(ListaImponibili.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", ListaImponibili.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
						End If

						Dim Imponibile As Decimal = ListaImponibili.value
						' ALIQUOTA is converted to Decimal implicitly. A blank or non-numeric
						' result throws, and the catch then drops the rest of the totals row.
						Dim AliquotaIva As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", ListaImponibili.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1)
						' VAT per code is taxable amount / 100 * rate, rounded to 2 places with
						' midpoints away from zero. For example, 1234.56 at 22 gives 271.6032,
						' shown as 271.60; 10.25 at 10 gives 1.025, which becomes 1.03. The
						' rounded values are summed into TotaleImposta.
						Dim IvaCosto As Decimal = Math.Round(Imponibile / 100 * AliquotaIva, 2, MidpointRounding.AwayFromZero)
						TotaleImposta = TotaleImposta + IvaCosto
						CellFinanziaria = RowFinanziaria.AddCell
						CellFinanziaria.Paddings.Vertical = 1
						CellFinanziaria.Paddings.Horizontal = 1
						CellFinanziaria.Width = New RelativeWidth(25)
						text = CellFinanziaria.AddText
						text.Alignment.Horizontal = 2
						text.Style = StiletextRigheDocSmall
						text.AddContent(Imponibile.ToString("N"))

						CellFinanziaria = RowFinanziaria.AddCell
						CellFinanziaria.Paddings.Vertical = 1
						CellFinanziaria.Paddings.Horizontal = 1
						CellFinanziaria.Width = New RelativeWidth(25)
						text = CellFinanziaria.AddText
						text.Alignment.Horizontal = 2
						text.Style = StiletextRigheDocSmall
						text.AddContent(IvaCosto.ToString("N"))

					End If
				Next
			End If

			' The exemption declaration is loaded only when EsenzioneIva is above 0. Its Nota is
			' printed in a full-width row under the VAT lines only when the loaded Codice is above
			' 0.
			Dim esif As New FunzioniElementi.DichiarazioneEsenzione
			If TestataFattura.EsenzioneIva > 0 Then
				'acquisizione descrizione esenzione
				esif = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
			ElseIf TestataFattura.EsenzioneIva = -1 Then
			End If
			If esif.Codice > 0 Then
				'scrivo l'eventuale descrizione di esenzione
				RowFinanziaria = TableFinanziaria.AddRow()
				CellFinanziaria = RowFinanziaria.AddCell
				CellFinanziaria.Paddings.Vertical = 1
				CellFinanziaria.Paddings.Horizontal = 1
				CellFinanziaria.Width = New RelativeWidth(100)
				text = CellFinanziaria.AddText
				text.Alignment.Horizontal = 0
				text.Style = StiletextRigheDocSmall
				text.AddContent(esif.Nota)
			End If

			Cell = Row.AddCell
			Cell.Width = New RelativeWidth(30)
			Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			Cell.Paddings.Vertical = 1
			Cell.Paddings.Horizontal = 1
			Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

			' The second cell holds its own nested table: a 4-point "scadenze" title, then up to
			' three rows of due dates.
			TableFinanziaria = Cell.AddTable()
			'intestazioni
			RowFinanziaria = TableFinanziaria.AddRow()
			CellFinanziaria = RowFinanziaria.AddCell
			CellFinanziaria.Paddings.Vertical = 1
			CellFinanziaria.Paddings.Horizontal = 1
			CellFinanziaria.Width = New RelativeWidth(100)
			text = CellFinanziaria.AddText
			text.Alignment.Horizontal = 0
			text.Style = StiletextRigheDocMicro
			If Language.ContainsKey("htpdoc_scadenze") Then
				text.AddContent(Language("htpdoc_scadenze"))
			Else
				text.AddContent("scadenze")
			End If

			'Recupero la lista delle scadenze
			Dim FunzioneModalitaPagamento As New FunzioniModalitaPagamento(Login)
			Dim Valuta As Integer = 1

			If TestataFattura.Chiave > 0 Then

				' SUM over no rows returns NULL, which ExecuteScalar hands back as DBNull.Value,
				' so the check keeps totaleAcconto at 0. The sum is used only when due dates have
				' to be computed.
				Dim StrSotegazione As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"
				Dim Dettagli As New OdbcCommand(StrSotegazione, DBData)
				Dettagli.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
				Dim chiavettaAcconto As Object = Dettagli.ExecuteScalar
				Dim totaleAcconto As Decimal = 0
				If chiavettaAcconto IsNot DBNull.Value Then
					totaleAcconto = chiavettaAcconto
				End If

				' Due dates stored for the invoice take precedence. They are computed through
				' CalcoloScadenze only when this list is Nothing or empty.
				Dim Scadenze As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
				If Not Scadenze Is Nothing AndAlso Scadenze.Count > 0 Then
					' Up to six due dates fit in a grid of two columns and three rows: the left
					' column holds the first, second and third dates, the right column the fourth,
					' fifth and sixth. For example, with four dates, row one shows dates 1 and 4,
					' and rows two and three show dates 2 and 3 with a blank right cell. A seventh
					' or later date is not printed.
					If Scadenze.Count >= 1 Then
						'Creo la riga scadenze con data e importo
						RowFinanziaria = TableFinanziaria.AddRow()
						CellFinanziaria = RowFinanziaria.AddCell
						CellFinanziaria.Paddings.Vertical = 1
						CellFinanziaria.Paddings.Horizontal = 1
						CellFinanziaria.Width = New RelativeWidth(50)
						text = CellFinanziaria.AddText
						text.Alignment.Horizontal = 0
						text.Style = StiletextRigheDocTiny

						' Stored items are cast to ScadenzaFatturaVendita and print their Importo.
						' DataScadenza must be yyyyMMdd text; otherwise ParseExact throws and the
						' catch ends the footer before the total cells are added.
						Dim Scadenza As FunzioniFattureVendita.ScadenzaFatturaVendita = CType(Scadenze(0), FunzioniFattureVendita.ScadenzaFatturaVendita)
						text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
										Scadenza.Importo.ToString("N"))

						' The right-hand cell holds the fourth date when at least four exist;
						' otherwise it holds a space, so each row has two 50% cells.
						If Scadenze.Count >= 4 Then
							CellFinanziaria = RowFinanziaria.AddCell
							CellFinanziaria.Paddings.Vertical = 1
							CellFinanziaria.Paddings.Horizontal = 1
							CellFinanziaria.Width = New RelativeWidth(50)
							text = CellFinanziaria.AddText
							text.Alignment.Horizontal = 0
							text.Style = StiletextRigheDocTiny

							Scadenza = CType(Scadenze(3), FunzioniFattureVendita.ScadenzaFatturaVendita)
							text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
											Scadenza.Importo.ToString("N"))
						Else
							CellFinanziaria = RowFinanziaria.AddCell
							CellFinanziaria.Paddings.Vertical = 1
							CellFinanziaria.Paddings.Horizontal = 1
							CellFinanziaria.Width = New RelativeWidth(50)
							text = CellFinanziaria.AddText
							text.Alignment.Horizontal = 0
							text.Style = StiletextRigheDocTiny
							text.AddContent(" ")
						End If
					End If

					'seconda riga scadenze

					If Scadenze.Count >= 2 Then
						RowFinanziaria = TableFinanziaria.AddRow()
						CellFinanziaria = RowFinanziaria.AddCell
						CellFinanziaria.Paddings.Vertical = 1
						CellFinanziaria.Paddings.Horizontal = 1
						CellFinanziaria.Width = New RelativeWidth(50)
						text = CellFinanziaria.AddText
						text.Alignment.Horizontal = 0
						text.Style = StiletextRigheDocTiny

						Dim Scadenza As FunzioniFattureVendita.ScadenzaFatturaVendita = CType(Scadenze(1), FunzioniFattureVendita.ScadenzaFatturaVendita)
						text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
										Scadenza.Importo.ToString("N"))

						If Scadenze.Count >= 5 Then
							CellFinanziaria = RowFinanziaria.AddCell
							CellFinanziaria.Paddings.Vertical = 1
							CellFinanziaria.Paddings.Horizontal = 1
							CellFinanziaria.Width = New RelativeWidth(50)
							text = CellFinanziaria.AddText
							text.Alignment.Horizontal = 0
							text.Style = StiletextRigheDocTiny

							Scadenza = CType(Scadenze(4), FunzioniFattureVendita.ScadenzaFatturaVendita)
							text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
											Scadenza.Importo.ToString("N"))
						Else
							CellFinanziaria = RowFinanziaria.AddCell
							CellFinanziaria.Paddings.Vertical = 1
							CellFinanziaria.Paddings.Horizontal = 1
							CellFinanziaria.Width = New RelativeWidth(50)
							text = CellFinanziaria.AddText
							text.Alignment.Horizontal = 0
							text.Style = StiletextRigheDocTiny
							text.AddContent(" ")
						End If
					End If

					'terza riga scadenze

					If Scadenze.Count >= 3 Then
						RowFinanziaria = TableFinanziaria.AddRow()
						CellFinanziaria = RowFinanziaria.AddCell
						CellFinanziaria.Paddings.Vertical = 1
						CellFinanziaria.Paddings.Horizontal = 1
						CellFinanziaria.Width = New RelativeWidth(50)
						text = CellFinanziaria.AddText
						text.Alignment.Horizontal = 0
						text.Style = StiletextRigheDocTiny

						Dim Scadenza As FunzioniFattureVendita.ScadenzaFatturaVendita = CType(Scadenze(2), FunzioniFattureVendita.ScadenzaFatturaVendita)
						text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
										Scadenza.Importo.ToString("N"))

						If Scadenze.Count >= 6 Then
							CellFinanziaria = RowFinanziaria.AddCell
							CellFinanziaria.Paddings.Vertical = 1
							CellFinanziaria.Paddings.Horizontal = 1
							CellFinanziaria.Width = New RelativeWidth(50)
							text = CellFinanziaria.AddText
							text.Alignment.Horizontal = 0
							text.Style = StiletextRigheDocTiny

							Scadenza = CType(Scadenze(5), FunzioniFattureVendita.ScadenzaFatturaVendita)
							text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
											Scadenza.Importo.ToString("N"))
						Else
							CellFinanziaria = RowFinanziaria.AddCell
							CellFinanziaria.Paddings.Vertical = 1
							CellFinanziaria.Paddings.Horizontal = 1
							CellFinanziaria.Width = New RelativeWidth(50)
							text = CellFinanziaria.AddText
							text.Alignment.Horizontal = 0
							text.Style = StiletextRigheDocTiny
							text.AddContent(" ")
						End If
					End If
				Else
					' Computed due dates start from DataFattura and ModalitaPagamento. They
					' receive the invoice total minus down payments, with TotaleImposta passed
					' separately. For example, Totale 1000 with 200 in down payments and 220 of
					' VAT passes 800 and 220.
					Dim ListaScadenze As ArrayList = FunzioneModalitaPagamento.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - totaleAcconto, TotaleImposta, Intestatario.AttributiFinanziari, 0, 0)
					If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
						If ListaScadenze.Count >= 1 Then
							'Creo la riga scadenze con data e importo
							RowFinanziaria = TableFinanziaria.AddRow()
							CellFinanziaria = RowFinanziaria.AddCell
							CellFinanziaria.Paddings.Vertical = 1
							CellFinanziaria.Paddings.Horizontal = 1
							CellFinanziaria.Width = New RelativeWidth(50)
							text = CellFinanziaria.AddText
							text.Alignment.Horizontal = 0
							text.Style = StiletextRigheDocTiny

							' Computed items are FunzioniModalitaPagamento.Scadenza. Each printed
							' amount is ValoreRata plus ValoreIva, laid out in the same three-row,
							' two-column grid as the stored dates.
							Dim Scadenza As FunzioniModalitaPagamento.Scadenza = CType(ListaScadenze(0), FunzioniModalitaPagamento.Scadenza)
							text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
											(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
							If ListaScadenze.Count >= 4 Then
								CellFinanziaria = RowFinanziaria.AddCell
								CellFinanziaria.Paddings.Vertical = 1
								CellFinanziaria.Paddings.Horizontal = 1
								CellFinanziaria.Width = New RelativeWidth(50)
								text = CellFinanziaria.AddText
								text.Alignment.Horizontal = 0
								text.Style = StiletextRigheDocTiny

								Scadenza = CType(ListaScadenze(3), FunzioniModalitaPagamento.Scadenza)
								text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
												(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
							Else
								CellFinanziaria = RowFinanziaria.AddCell
								CellFinanziaria.Paddings.Vertical = 1
								CellFinanziaria.Paddings.Horizontal = 1
								CellFinanziaria.Width = New RelativeWidth(50)
								text = CellFinanziaria.AddText
								text.Alignment.Horizontal = 0
								text.Style = StiletextRigheDocTiny
								text.AddContent(" ")
							End If
						End If

						'seconda riga scadenze

						If ListaScadenze.Count >= 2 Then
							RowFinanziaria = TableFinanziaria.AddRow()
							CellFinanziaria = RowFinanziaria.AddCell
							CellFinanziaria.Paddings.Vertical = 1
							CellFinanziaria.Paddings.Horizontal = 1
							CellFinanziaria.Width = New RelativeWidth(50)
							text = CellFinanziaria.AddText
							text.Alignment.Horizontal = 0
							text.Style = StiletextRigheDocTiny

							Dim Scadenza As FunzioniModalitaPagamento.Scadenza = CType(ListaScadenze(1), FunzioniModalitaPagamento.Scadenza)
							text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
											(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
							If ListaScadenze.Count >= 5 Then
								CellFinanziaria = RowFinanziaria.AddCell
								CellFinanziaria.Paddings.Vertical = 1
								CellFinanziaria.Paddings.Horizontal = 1
								CellFinanziaria.Width = New RelativeWidth(50)
								text = CellFinanziaria.AddText
								text.Alignment.Horizontal = 0
								text.Style = StiletextRigheDocTiny

								Scadenza = CType(ListaScadenze(4), FunzioniModalitaPagamento.Scadenza)
								text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
												(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
							Else
								CellFinanziaria = RowFinanziaria.AddCell
								CellFinanziaria.Paddings.Vertical = 1
								CellFinanziaria.Paddings.Horizontal = 1
								CellFinanziaria.Width = New RelativeWidth(50)
								text = CellFinanziaria.AddText
								text.Alignment.Horizontal = 0
								text.Style = StiletextRigheDocTiny
								text.AddContent(" ")
							End If
						End If

						'terza riga scadenze

						If ListaScadenze.Count >= 3 Then
							RowFinanziaria = TableFinanziaria.AddRow()
							CellFinanziaria = RowFinanziaria.AddCell
							CellFinanziaria.Paddings.Vertical = 1
							CellFinanziaria.Paddings.Horizontal = 1
							CellFinanziaria.Width = New RelativeWidth(50)
							text = CellFinanziaria.AddText
							text.Alignment.Horizontal = 0
							text.Style = StiletextRigheDocTiny

							Dim Scadenza As FunzioniModalitaPagamento.Scadenza = CType(ListaScadenze(2), FunzioniModalitaPagamento.Scadenza)
							text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
											(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))

							If ListaScadenze.Count >= 6 Then
								CellFinanziaria = RowFinanziaria.AddCell
								CellFinanziaria.Paddings.Vertical = 1
								CellFinanziaria.Paddings.Horizontal = 1
								CellFinanziaria.Width = New RelativeWidth(50)
								text = CellFinanziaria.AddText
								text.Alignment.Horizontal = 0
								text.Style = StiletextRigheDocTiny

								Scadenza = CType(ListaScadenze(5), FunzioniModalitaPagamento.Scadenza)
								text.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & _
												(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
							Else
								CellFinanziaria = RowFinanziaria.AddCell
								CellFinanziaria.Paddings.Vertical = 1
								CellFinanziaria.Paddings.Horizontal = 1
								CellFinanziaria.Width = New RelativeWidth(50)
								text = CellFinanziaria.AddText
								text.Alignment.Horizontal = 0
								text.Style = StiletextRigheDocTiny
								text.AddContent(" ")
							End If
						End If
					End If
				End If
			End If

			' The printed total is Valuta, a space, then TestataFattura.Totale plus the
			' TotaleImposta computed above, in N2 format. For example, 1000.00 + 220.00 with
			' Valuta "EUR" gives "EUR 1,220.00" under an en-US culture. Down payments are not
			' subtracted here.
			If TestataFattura.Chiave > 0 Then
				Cell = Row.AddCell
				Cell.Width = New RelativeWidth(10)
				Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Paddings.Vertical = 3
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
				text = Cell.AddText
				text.Alignment.Horizontal = 2
				text.Style = StiletextRigheDoc
				' This label uses the key "totale", without the htpdoc_ prefix the other labels
				' carry.
				If Language.ContainsKey("totale") Then
					text.AddContent(Language("totale"))
				Else
					text.AddContent("totale")
				End If
				text.AddContent(": ")

				Cell = Row.AddCell
				Cell.Width = New RelativeWidth(15)
				Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Paddings.Vertical = 3
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
				text = Cell.AddText
				text.Alignment.Horizontal = 1
				text.Style = StiletextRigheDocSmall
				text.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TotaleImposta).ToString("N2"))
			Else
				' Without a positive invoice key no total is printed. The two cells keep their
				' widths and borders and hold a space, so the row still spans 45+30+10+15 = 100.
				Cell = Row.AddCell
				Cell.Width = New RelativeWidth(10)
				Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Paddings.Vertical = 3
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
				text = Cell.AddText
				text.Alignment.Horizontal = 2
				text.Style = StiletextRigheDoc
				text.AddContent(" ")

				Cell = Row.AddCell
				Cell.Width = New RelativeWidth(15)
				Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cell.Paddings.Vertical = 3
				Cell.Paddings.Horizontal = 3
				Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
				text = Cell.AddText
				text.Alignment.Horizontal = 1
				text.Style = StiletextRigheDocSmall
				text.AddContent(" ")
			End If
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub
#End Region


End Class
