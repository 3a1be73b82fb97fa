' Builds an A4 PDF of a proforma invoice, or of a credit note when the invoice's causale type is
' "N", and returns the encrypted path of the saved file. GeneraStampa opens the company and system
' ODBC connections, loads the invoice header and its original holder, loads an Italian or English
' label dictionary into the Language field, and then calls PDF, which adds the page header, the
' page-number footer and the body. PDF_Body lays out the body from top to bottom: the header
' block, the document lines with their notes, components, advance payments and exemption text, and
' finally the VAT summary, the due dates and the total. Every layout method reads Language, so
' GeneraStampa must set it first, and the number formats come from the decimal counts fixed in the
' constructor. A Hashtable of taxable amounts per VAT code is filled while the lines are drawn and
' read by the footer, so the lines must be drawn first; each layout method logs its own exceptions
' instead of passing them up.
#Region "Imports"
Imports System.IO
Imports System.Data


Imports PWKernel

Imports System.Globalization
Imports TelnoVan.TelnoVan
Imports System.Collections

#End Region

''' <summary>
''' The constructor binds every helper to one login. Language is reassigned by every GeneraStampa
''' call and read by all the layout methods, so two prints on the same instance must not run at the
''' same time.
''' </summary>
Public Class LT_FatturaProforma
#Region "Dichiarazioni"
	''' <summary>
	''' Login carries the two connection strings opened by GeneraStampa and the user name passed to
	''' every Utility.LogRecord call. It is also handed to each PWKernel helper built here and
	''' inside the layout methods.
	''' </summary>
	Private Login As TelnoVan.TelnoVan.StrutturaLogin
	Private Utility As TelnoVan.TelnoVan
	''' <summary>
	''' Label dictionary for the current print, keyed by strings such as jalvevio_numerofattura.
	''' Most lookups use the indexer directly, which throws KeyNotFoundException for an absent key.
	''' The enclosing layout method catches that exception, so the rest of its block is not drawn.
	''' Only the document title and the total label check ContainsKey first and fall back to fixed
	''' text.
	''' </summary>
	Private Language As Dictionary(Of String, String)
	''' <summary>
	''' Location string passed unchanged to Utility.GetDictionary, together with the language code
	''' and "application", whenever the dictionary is loaded.
	''' </summary>
	Private IndirizzoDictionary As String
	Private FunzioniFattureProforma As PWKernel.FunzioniFattureProforma
	Private FunzioniElementi As PWKernel.FunzioniElementi
	
    ''' <summary>
    ''' Decimal places used to build the standard .NET "N" format specifiers: the values count for
    ''' prices, the quantities count for line quantities and the discounts count for percentages.
    ''' For example, a count of 3 turns 12.5 into "12.500" under an en-US culture.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer
#End Region

    ''' <summary>
    ''' Reads optional decimal counts from ListaParametri under the keys NUMERODECIMALIVALORI,
    ''' NUMERODECIMALIQUANTITA and NUMERODECIMALISCONTI, each defaulting to 2. A key that is absent,
    ''' or whose value is Nothing or blank after Trim, keeps the default. A present, non-blank value
    ''' goes through Integer.Parse, so text such as "two" throws FormatException, and nothing in the
    ''' constructor catches it. ListaParametri itself must not be Nothing, because ContainsKey is
    ''' called on it directly.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal ListaParametri As Dictionary(Of String, String))
        Login = LoginValue
        ' Utility is built from the same login and supplies the dictionaries, paths, code lookups,
        ' encryption and logging that the rest of the class calls.
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)

        'Verifico se ci sono dei parametri passati dall'utente sul numero di decimali da utilizzare
        'Numero di decimali per i valori
        NumeroDecimaliValori = 2

        ' Example: a value of "4" formats prices with "N4", so 10 prints as 10.0000 under an en-US
        ' culture, while a value of " " keeps 2.
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso Trim(ListaParametri("NUMERODECIMALIVALORI") & "") <> "" Then
            NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
        End If

        'Numero di decimali per le quantità
        NumeroDecimaliQuantita = 2

        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso Trim(ListaParametri("NUMERODECIMALIQUANTITA") & "") <> "" Then
            NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
        End If

        'Numero di decimali per gli sconti
        NumeroDecimaliSconti = 2

        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso Trim(ListaParametri("NUMERODECIMALISCONTI") & "") <> "" Then
            NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
        End If

        ' The totals count is fixed at 2, and unlike the three counts above no parameter can
        ' change it.
        NumeroDecimaliTotali = 2
    End Sub

#Region "Generica"
    ''' <summary>
    ''' Produces the PDF for the proforma invoice with key ChiaveFattura and returns
    ''' Utility.CryptData of the file path. It returns "" when any step up to publishing throws.
    ''' Failures inside the layout methods are logged there and never reach this Catch, so the file
    ''' is still published with whatever the report held when the failure happened.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String

        ' DBData uses the company connection string and serves every record lookup. Dbsys uses the
        ' system connection string and is passed only to the page-header builder inside PDF.
        Dim DBData As New Data.Odbc.OdbcConnection
        Dim Dbsys As New Data.Odbc.OdbcConnection

        Try
            'Apertura database aziende
            DBData.ConnectionString = Login.DBAziendaString
            ' If opening Dbsys throws after DBData is already open, the Finally block still closes
            ' DBData.
            DBData.Open()
            Dbsys.ConnectionString = Login.DBString
            Dbsys.Open()

            'Recupero testata fattura
			Dim TestataFattura As New PWKernel.FunzioniFattureProforma.TestataFatturaProforma
			TestataFattura = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, ChiaveFattura)
			' A non-positive Chiave is treated as "no such invoice": the message key is thrown,
			' the Catch below logs it, and the method returns "". Because of this check, every
			' layout method below only ever sees a header with a positive key.
			If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma")

			'Recupero intestatario originale
			Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi
			Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.Tutti, True, True, False, False, False)
			' A blank Codice on the fetched record means the holder was not found, and the same
			' throw, log and return "" path applies. Trim of Codice & "" also treats Nothing as
			' blank.
			If Trim(Intestatario.Codice & "") = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

			'Verifico se devo stampare il tutto in inglese o in italiano
			If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
				' Language choice: a Nazione of 0 or 82 loads the "it" dictionary, and any other
				' value loads "en". For example, a holder with Nazione 0 gets Italian labels and a
				' holder with Nazione 5 gets English ones. Fixed texts elsewhere in the layout
				' stay Italian either way.
				Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
			Else
				Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
			End If

			'Definizione del path e del nome del file         
            Dim NomeFile As String = "FTP_" & TestataFattura.NumeroFattura.Replace("/", "_") & "_" & TestataFattura.DataFattura & ".pdf"
            ' The file name is "FTP_", then the invoice number with every "/" turned into "_",
            ' then an underscore, the raw DataFattura string and ".pdf". For example, number
            ' "12/A" gives FTP_12_A_ followed by DataFattura and .pdf. The name is appended to the
            ' generic temporary folder path, so printing the same invoice twice targets the same
            ' file name.
            Dim PathFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GenericTemporaryFolder, "GENERIC", "", "", 0, "") & NomeFile

            'Creazione del report
            Dim Report As New Siberix.Report.Report

            'Preparazione del PDF
            PDF(DBData, Dbsys, Report, TestataFattura, Intestatario)

            'Salvataggio del report
            Report.Publish(PathFile, Siberix.Report.FileFormat.Pdf)

            'Ritorno il percorso cifrato del report
            DBData.Close()
            ' Both connections are closed here before the return. The Finally block checks State,
            ' so it does not close them a second time on this path.
            Dbsys.Close()

            ' The caller receives the encrypted form of the path, not the plain path.
            Return Utility.CryptData(PathFile)
        Catch ex As Exception
            ' Every exception up to this point, including the two not-found checks, is logged with
            ' the login's user and turned into an empty string, which is the only failure signal
            ' the caller gets.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Runs on both the normal and the failing path; only connections that are not already
            ' Closed are closed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If Dbsys.State <> ConnectionState.Closed Then Dbsys.Close()
        End Try
    End Function

#End Region

#Region "PDF"

    ''' <summary>
    ''' Builds the whole page content on Report in this order: one A4 portrait section, then the
    ''' shared page header, the page-number footer and a container holding the body. The connections
    ''' and the report are passed ByRef but never reassigned here. Any exception is logged and
    ''' swallowed, so GeneraStampa still goes on to publish the report.
    ''' </summary>
    Private Sub PDF(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Dbsys As Data.Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
		Try
			'Dichiarazione della pagina
			Dim Section As Siberix.Report.Section.ISection = Report.AddSection()
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            '------------------
            'CREAZIONE HEADER E FOOTER PRINCIPALE DEL REPORT
            '------------------
            'Dichiarazione dell'header
            Dim Report_PDF As New PWKernel.Report(Login)
            ' The page header comes from PWKernel.Report and is the only user of the system
            ' connection Dbsys.
            Report_PDF.LT_Header_V(Section, Dbsys)

			'Dichiarazione del footer
			PDF_Footer(Section)

			'-------------------
			'CREAZIONE BODY
			'-------------------
			'Dichiarazione dell'oggetto principale
			Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
			' Everything below the page header is built inside this one named container by
			' PDF_Body.
			PDF_Body(DBData, Container, TestataFattura, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a repeating footer 10 units high and attaches page numbering to the section in 8-point
    ''' Arial, offset by -3. The numbering template is fixed Italian text and is not taken from
    ''' Language, so English prints show it as well. Any exception is only logged.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim FooterStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 10
            Dim Numerazione As New Siberix.Report.Section.PageNumbering
            Numerazione.Template = "Pagina {0} di {1}"
            Numerazione.Style = FooterStyle
            Numerazione.OffsetY = -3
            Numerazione.Continue = False
            Numerazione.SkipFirst = False
            Section.PageNumbering = Numerazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

	''' <summary>
	''' Lays out the body as one full-width table. Its first row holds a single cell with an inner
	''' table. PDF_Body_Intestazione fills that inner table's header, and PDF_Body_RigheDoc then
	''' adds the line rows beneath it. Finally, PDF_Body_TabellaFooter appends the VAT and totals
	''' row to the outer table. The Hashtable created here is the one the line step fills and the
	''' footer step reads, which is why the footer must come last.
	''' </summary>
	Private Sub PDF_Body(ByRef DBData As Data.Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
		'Funzione che gestisce il body del pdf
		Try
			'Creo la tabella principale che conterrà tutto
			Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable()
			' A relative width of 100 makes the outer table as wide as its container. The inner
			' tables below give their cells relative shares of their own width, each group adding
			' up to 100.
			TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
			TablePrincipale.Spacings.Top = 20
			TablePrincipale.Spacings.Right = 20
			TablePrincipale.Spacings.Left = 20
			TablePrincipale.Spacings.Bottom = 5

			'Dichiarazione della hashtable degli imponibili per codice IVA
			Dim ImponibiliSoggetteACoperto As New Hashtable

			'Aggiungo una riga principale alla tabella
			Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow
			Dim col As Siberix.Report.Table.ICell
			col = Row.AddCell

            'Creo una tabella nella colonna SINISTRA        
            Dim TableSinistra As Siberix.Report.Table.ITable = col.AddTable

			'Salvo le impostazioni della colonna sinistra
			TableSinistra.Spacings.All = 0
			' The header block goes into the header of the inner table, so it sits above the line
			' rows that the next call adds to the same table.
			PDF_Body_Intestazione(DBData, TableSinistra, TestataFattura, Intestatario)

			'Continuo a popolare con le righe della fattura
			PDF_Body_RigheDoc(DBData, TableSinistra, TestataFattura, ImponibiliSoggetteACoperto)

			'Aggiungo il footer della tabella principale
			PDF_Body_TabellaFooter(DBData, TablePrincipale, TestataFattura, ImponibiliSoggetteACoperto, Intestatario)

		Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

	''' <summary>
	''' Fills the header of the given table with the document's top block. The single header cell
	''' holds two tables. The first is split 40/60, with title, number and date on the left and the
	''' billing and shipping addresses on the right. The second alternates label rows and value
	''' rows: customer, causale and payment (20/20/60), carrier, delivery and shipping mode
	''' (40/30/30), and weight, packages, appearance, VAT number and tax code (10/10/50/15/15).
	''' Labels come from Language in 5-point text and values appear in 8-point text.
	''' </summary>
	Private Sub PDF_Body_Intestazione(ByRef DBData As Data.Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
		Try
			'Preparo gli stili che utilizzerò per la tabella
			Dim StileTitoloStorno As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
			Dim StileTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
			Dim StileTestoNeutro As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
			Dim StileTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

			'Creazione delle testate
			Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
			' Repeat is switched on for this header, so the top block is set to appear again above
			' the line rows when they run onto later pages.
			Header.Repeat = True

            'Creo la cella che conterrà la prima parte del documento
            Dim CellaPrincipale As Siberix.Report.Table.ICell = Header.AddCell
            Dim col As Siberix.Report.Table.ICell


            ' The call names table an_causaliven and columns CODICE and TIPOCAUSALE to get the
            ' type of the invoice's causale. Appending "" turns a Nothing result into an empty
            ' string, so the comparison with "N" below always gets a string.
            Dim Causale As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""


			' se Causale = "N" allora è una nota di accredito
			'Creazione della tabella avvalorata da 3 sottotabelle
			Dim TableSinistra As Siberix.Report.Table.ITable = CellaPrincipale.AddTable
			Dim RowTabella As Siberix.Report.Table.IRow = TableSinistra.AddRow
			'******'************************************************************************

			'Creo una prima parte di tabella che sia tabulata suddivisa in tre colonne.Questa conterrà le info superiori del documento
			'Realizzo la prima col
			col = RowTabella.AddCell
			' Left part of the top block, 40 of the 100 shared with the address part. Its content
			' is aligned to the bottom of the row.
			col.Width = New Siberix.Report.RelativeWidth(40)
			col.Alignment.Vertical = Siberix.Report.Alignment.Bottom

			' MIO
			Dim Tabella As Siberix.Report.Table.ITable = col.AddTable
			Dim Riga As Siberix.Report.Table.IRow = Tabella.AddRow
			'Creo la colonna
			col = Riga.AddCell
			col.Width = New Siberix.Report.RelativeWidth(100)
			col.Paddings.Left = 3


			'' FINE MIO


			Dim Testo As Siberix.Report.Text.IText = col.AddText
			Testo.Spacings.Bottom = 3
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitoloStorno

			' A causale type of exactly "N" prints the fixed Italian title NOTA ACCREDITO in every
			' language. Any other type uses the jalvevio_fatturaproforma label, or the fixed text
			' FATTURA PROFORMA when the dictionary lacks that key.
			If Causale = "N" Then
				Testo.AddContent("NOTA ACCREDITO")
			Else
				'***************************
				If Language.ContainsKey("jalvevio_fatturaproforma") Then
					Testo.AddContent(Language("jalvevio_fatturaproforma"))
				Else
					Testo.AddContent("FATTURA PROFORMA")
				End If
			End If

			'****************************************************************************
			Riga = Tabella.AddRow
			'Creo la colonna
			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(50)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			' From here on, labels are read with the plain indexer. A dictionary without
			' jalvevio_numerofattura therefore ends the header block at this point, and the Catch
			' at the end of the method logs the exception.
			Testo.AddContent(Language("jalvevio_numerofattura"))


			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(50)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_datafattura"))


			'****************************************************************************
			Riga = Tabella.AddRow
			'Creo la colonna
			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(50)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTestoNeutro
			' NumeroFattura is printed exactly as stored, slashes included; only the file name
			' replaces them.
			Testo.AddContent(TestataFattura.NumeroFattura)


			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(50)

			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTestoNeutro
			' DataFattura is a yyyyMMdd string. When Utility.IsDate accepts it, it is parsed with
			' that exact pattern and printed as dd/MM/yyyy; otherwise the cell gets a single
			' space.
			If Utility.IsDate(TestataFattura.DataFattura) Then
				Testo.AddContent(DateTime.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy"))

			Else
				Testo.AddContent(" ")
			End If

			'********************************************************************************************
			'********************************************************************************************


			col = RowTabella.AddCell
			' The right-hand part, 60 wide, holds a two-column table: the holder label and billing
			' address on the left, and the shipping label and address on the right.
			col.Width = New Siberix.Report.RelativeWidth(60)


			Dim Tab As Siberix.Report.Table.ITable = col.AddTable
			Dim RigaTab As Siberix.Report.Table.IRow = Tab.AddRow
			'Creo la colonna
			col = RigaTab.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Width = New Siberix.Report.RelativeWidth(50)


			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_intestatario"))

			col = RigaTab.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(50)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("htpdoc_indirizzospedizione"))


			'****************************************************************************
			'Inserisco ragione sociale e indirizzo

			RigaTab = Tab.AddRow
			'Creo la colonna
			col = RigaTab.AddCell

			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 5
			col.Width = New Siberix.Report.RelativeWidth(50)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTestoNeutro

			' The billing address is the first entry of Intestatario.Indirizzi. The string has
			' four lines: company name, street with number, postcode with town and province, and
			' the country description that the call reads from an_nazioni.
			Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = If(Intestatario.Indirizzi.Count > 0, Intestatario.Indirizzi(0), Nothing)
			Dim Stringa As String = Intestatario.RagioneSociale & Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico
			Stringa = Stringa & Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
			Stringa = Stringa & Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
			Testo.AddContent(Stringa)

			col = RigaTab.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 5
			col.Width = New Siberix.Report.RelativeWidth(50)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTestoNeutro

			' A non-blank IndirizzoAlternativo greater than zero selects a separate delivery
			' address, fetched by that key and printed in the same four-line shape under the
			' holder's own company name. Otherwise the shipping cell repeats the billing text
			' built above, so both columns show the same address.
			If Trim(TestataFattura.IndirizzoAlternativo & "") <> "" AndAlso TestataFattura.IndirizzoAlternativo > 0 Then
				Dim IndirizzoConsegna As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoAlternativo)
				Dim StringaSpedizione As String = Intestatario.RagioneSociale & Environment.NewLine & IndirizzoConsegna.Via & ", " & IndirizzoConsegna.Civico
				StringaSpedizione = StringaSpedizione & Environment.NewLine & IndirizzoConsegna.CAP & " " & IndirizzoConsegna.Localita & " " & IndirizzoConsegna.Provincia
				StringaSpedizione = StringaSpedizione & Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoConsegna.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
				Testo.AddContent(StringaSpedizione)
			Else
				Testo.AddContent(Stringa)
			End If


			'****************************************************************************

			'Tabelle MIO
			Tabella = CellaPrincipale.AddTable
			' Second header table. Each label row uses top borders and 5-point text, and the value
			' row right after it has no top border, so each label and its value read as one boxed
			' field.
			Riga = Tabella.AddRow

			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(20)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_cliente"))

			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(20)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_causale"))

			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(60)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_modalitapagamento"))

			'***********************************************************************

			Riga = Tabella.AddRow

			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(20)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)



			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTestoNeutro
			' The holder's code is printed as stored, without a lookup.
			Testo.AddContent(TestataFattura.IntestatarioOriginale)


			'********************************************************************

			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(20)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTestoNeutro

			If Trim(TestataFattura.Causale & "") <> "" Then
				' Causale and payment mode are shown by description, looked up by code in
				' an_causaliven and an_modpag. A blank causale code leaves its cell without
				' content, while a blank payment code writes a single space.
				Testo.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
			End If

			'********************************************************************

			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(60)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTestoNeutro

            If Trim(TestataFattura.ModalitaPagamento & "") <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                Testo.AddContent(" ")
            End If


            '********************************************************************

            Riga = Tabella.AddRow
			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(40)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_vettore"))

			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(30)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_modalitaconsegna"))


			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(30)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_modalitaspedizione"))


			'********************************************************************

			Riga = Tabella.AddRow

			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(40)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTestoNeutro

            ' A non-empty carrier code is shown as the RAGIONE value found for it in an_enti, and
            ' an empty one prints a single space. The delivery and shipping modes below follow the
            ' same pattern with an_modcons and an_modsped, after Trim.
            If TestataFattura.Vettore <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_enti", TestataFattura.Vettore, "CODICE", "RAGIONE", True, Nothing, "", -1) & "")
            Else
                Testo.AddContent(" ")
            End If


            col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(30)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTestoNeutro
			If Trim(TestataFattura.ModalitaConsegna & "") <> "" Then
				Testo.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
			Else
				Testo.AddContent(" ")
			End If

			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(30)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTestoNeutro

            If Trim(TestataFattura.ModalitaSpedizione & "") <> "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                Testo.AddContent(" ")
            End If

            '**************************************************************************************************************

            ' FINE MIO

            Riga = Tabella.AddRow
			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(10)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_peso"))


			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(10)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_colli"))


			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(50)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_aspettoesteriore"))

			'***** Aggiunta + ... ********
			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(15)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_partitaiva"))



			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(15)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTitolo
			Testo.AddContent(Language("jalvevio_codicefiscale"))

			'********************************************************************************************

			Riga = Tabella.AddRow

			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(10)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
			Testo.Style = StileTestoNeutro

			' Net weight is printed only when it is non-zero, with two decimals and the KG suffix.
			' For example, 12.5 gives "12.50 KG" under an en-US culture, and 0 leaves the cell
			' empty.
			If TestataFattura.PesoNetto <> 0 Then
				Testo.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
			End If


			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(10)
			col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
			Testo.Style = StileTestoNeutro
			' The package count is turned into a string and parsed back as Decimal so it prints
			' with two decimals: 3 prints as "3.00" under an en-US culture. The parse uses the
			' current culture.
			Testo.AddContent(Decimal.Parse(CStr(TestataFattura.Colli)).ToString("N2"))


			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(50)
			col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = StileTestoNeutro
			If Trim(TestataFattura.AspettoEsterioreDeiBeni1 & "") <> "" Then
				Testo.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")

			End If

			' The line break is added even when one or both appearance codes are blank, so a
			' second description always starts on its own line.
			Testo.AddContent(Environment.NewLine)

			If Trim(TestataFattura.AspettoEsterioreDeiBeni2 & "") <> "" Then
				Testo.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")

			End If


			''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(15)
			col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
			Testo.Style = StileTestoNeutro

			' VAT number and tax code are printed only when their text is neither empty nor "0";
			' otherwise a single space is written.
			If Not Intestatario.PartitaIVA.ToString = "" AndAlso Not Intestatario.PartitaIVA.ToString = "0" Then
				Testo.AddContent(Intestatario.PartitaIVA)
			Else
				Testo.AddContent(" ")
			End If

			col = Riga.AddCell
			col.Paddings.Vertical = 2
			col.Paddings.Horizontal = 3
			col.Width = New Siberix.Report.RelativeWidth(15)
			col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Testo = col.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
			Testo.Style = StileTestoNeutro

			If Not Intestatario.CodiceFiscale.ToString = "" AndAlso Not Intestatario.CodiceFiscale.ToString = "0" Then
				Testo.AddContent(Intestatario.CodiceFiscale)
			Else
				Testo.AddContent(" ")
			End If

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

    ''' <summary>
    ''' Adds one row with one cell to the given table and builds the line table inside it: the
    ''' column header, all data rows, the page-break divider, and then a closing filler row.
    ''' ListaImponibili is the Hashtable shared with PDF_Body; PDF_Body_RigheDoc_Dati fills it and
    ''' the footer reads it later.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc(ByRef DBData As Data.Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ListaImponibili As Hashtable)
        Try
            'Aggiungo una riga principale alla tabella
            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim col As Siberix.Report.Table.ICell

            'Creo una tabella nella colonna SINISTRA       
            col = Row.AddCell
            Dim Table As Siberix.Report.Table.ITable = col.AddTable
            Table.Spacings.Vertical = 3
            Table.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' The header and divider are properties of the same inner table as the data rows, so
            ' all three calls must receive this Table and not the outer one.
            PDF_Body_RigheDoc_Header(Table)
            PDF_Body_RigheDoc_Dati(DBData, Table, TestataFattura, ListaImponibili)
            PDF_Body_Divider(Table, TestataFattura)

            'Aggiungo il footer della tabella principale
            Row = Table.AddRow
            ' Closing filler row with the same seven column widths as the header (50, 5, 10, 10,
            ' 10, 10, 5) and a bottom border on every cell, which closes the grid under the last
            ' printed row. The first cell also gets a stretcher group with a clearance of 70.
            col = Row.AddCell
            col.Width = New Siberix.Report.RelativeWidth(50)
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' allungo questa colonna per bene.

            Dim gr As Siberix.Report.IGroup = col.AddGroup
            Dim sf As Siberix.Report.IStretcher = gr.AddStretcher
            sf.Clearance = 70


            col = Row.AddCell
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Width = New Siberix.Report.RelativeWidth(5)

            col = Row.AddCell
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Width = New Siberix.Report.RelativeWidth(10)

            col = Row.AddCell
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Width = New Siberix.Report.RelativeWidth(10)


            col = Row.AddCell
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Width = New Siberix.Report.RelativeWidth(10)

            col = Row.AddCell
            col.Width = New Siberix.Report.RelativeWidth(10)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            col = Row.AddCell
            col.Width = New Siberix.Report.RelativeWidth(5)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Defines the column header of the line table: article, unit, ordered quantity, price,
    ''' discounts, net amount and VAT, with relative widths 50, 5, 10, 10, 10, 10 and 5 that add up
    ''' to 100. Every row added later by the note, data, component, advance, exemption and filler
    ''' code repeats exactly these seven widths so the columns line up. A width change here has to
    ''' be made in all of them.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' Light grey background shared by all seven header cells. Only the first cell also has
            ' a left border, and the later rows mirror that on their first cell.
            Dim Background As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(242, 242, 242))

            'Creazione delle testate
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            Header.Repeat = True

            'Creo la cella che conterrà la tabella con le informazioni dei righi
            Dim col As Siberix.Report.Table.ICell = Header.AddCell
            Dim Tabella As Siberix.Report.Table.ITable = col.AddTable()
            Tabella.Spacings.All = 0

            'Aggiungo riga alla tabella figlia principale
            Dim Riga As Siberix.Report.Table.IRow = Tabella.AddRow

            'Creo le altre colonne della riga
            col = Riga.AddCell
            col.Background.Brush = Background
            col.Width = New Siberix.Report.RelativeWidth(50)
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Paddings.Vertical = 3
            col.Paddings.Horizontal = 3
            col.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Testo As Siberix.Report.Text.IText = col.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = Style
            Testo.AddContent(Language("jalvevio_articolo"))

            'Cella che conterrà il campo dell'Unita di Misura
            col = Riga.AddCell
            col.Background.Brush = Background
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Width = New Siberix.Report.RelativeWidth(5)
            col.Paddings.Vertical = 3
            col.Paddings.Horizontal = 3
            col.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = col.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Style
            ' The unit column title is the fixed text "um", not a dictionary label, so it is the
            ' same in both languages.
            Testo.AddContent("um")


            'Cella che conterrà il campo della quantità ordinata
            col = Riga.AddCell
            col.Background.Brush = Background
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Width = New Siberix.Report.RelativeWidth(10)
            col.Paddings.Vertical = 3
            col.Paddings.Horizontal = 3
            col.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = col.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Style
            Testo.AddContent(Language("jalvevio_quantordine"))

            'Cella che conterrà il campo del prezzo
            col = Riga.AddCell
            col.Background.Brush = Background
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Width = New Siberix.Report.RelativeWidth(10)
            col.Paddings.Vertical = 3
            col.Paddings.Horizontal = 3
            col.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = col.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Style
            Testo.AddContent(Language("jalvevio_prezzo"))

            'Cella che conterrà il campo degli sconti
            col = Riga.AddCell
            col.Background.Brush = Background
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Width = New Siberix.Report.RelativeWidth(10)
            col.Paddings.Vertical = 3
            col.Paddings.Horizontal = 3
            col.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = col.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Style
            Testo.AddContent(Language("jalvevio_sconti"))

            'Cella che conterrà il campo dell'importo netto
            col = Riga.AddCell
            col.Background.Brush = Background
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Width = New Siberix.Report.RelativeWidth(10)
            col.Paddings.Vertical = 3
            col.Paddings.Horizontal = 3
            col.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = col.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Style
            Testo.AddContent(Language("jalvevio_importonetto"))

            'Cella che conterrà il campo dell'IVA
            col = Riga.AddCell
            col.Background.Brush = Background
            col.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            col.Width = New Siberix.Report.RelativeWidth(5)
            col.Paddings.Vertical = 3
            col.Paddings.Horizontal = 3
            col.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = col.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = Style
            Testo.AddContent(Language("jalvevio_iva"))


            Header.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

	''' <summary>
	''' Adds the data rows of the line table in this order: header notes marked TESTATA, each
	''' document line followed by its components and printable notes, notes marked FONDO, one row
	''' per advance payment, and the VAT exemption declaration. While drawing the lines, it adds
	''' each line's taxable amount to ElencoImponibili under the line's VAT code.
	''' PDF_Body_TabellaFooter later turns that table into the VAT summary.
	''' </summary>
	Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoImponibili As Hashtable)
		'Funzione di stampa delle righe di dati del documento
		Try

			'Dichiarazione di utility
			Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
			Dim StileTestoNeutro As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

			'Dichiarazione degli oggetti per le righe
			Dim Row As Siberix.Report.Table.IRow
			Dim col As Siberix.Report.Table.ICell
			Dim Testo As Siberix.Report.Text.IText

			'Recupero le note del documento
			Dim ListaNoteDoc As ArrayList = FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, TestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Codice_Testo, FunzioniCommenti.NoteDaRecuperare.NoteTestata)
			'Cerco all'interno della lista se ci sono note da stampare
			For Each NotaLista As FunzioniCommenti.Nota In ListaNoteDoc
				' Only notes whose POSIZIONE field is TESTATA and whose FATTURA field is the
				' trimmed text "true" print here, before any line. The same list is scanned again
				' after the lines for FONDO notes. The note text fills the first cell, and the six
				' other cells stay empty but bordered to keep the column grid.
				If (NotaLista.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (NotaLista.CampiCodice("FATTURA") & "").Trim = "true" Then

					'Creazione della riga della nota
					Row = Table.AddRow
					col = Row.AddCell
					col.Width = New Siberix.Report.RelativeWidth(50)
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Paddings.Vertical = 3
					col.Paddings.Horizontal = 3
					col.Alignment.Vertical = Siberix.Report.Alignment.Middle
					Testo = col.AddText
					Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
					Testo.Style = StileTestoNeutro
					Testo.AddContent(NotaLista.Nota)

					col = Row.AddCell
					col.Paddings.Vertical = 3
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Width = New Siberix.Report.RelativeWidth(5)

					col = Row.AddCell
					col.Paddings.Vertical = 3
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Width = New Siberix.Report.RelativeWidth(10)

					col = Row.AddCell
					col.Paddings.Vertical = 3
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Width = New Siberix.Report.RelativeWidth(10)

					col = Row.AddCell
					col.Paddings.Vertical = 3
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Width = New Siberix.Report.RelativeWidth(10)

					col = Row.AddCell
					col.Paddings.Vertical = 3
					col.Width = New Siberix.Report.RelativeWidth(10)
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

					col = Row.AddCell
					col.Paddings.Vertical = 3
					col.Width = New Siberix.Report.RelativeWidth(5)
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

				End If
			Next

			'Richiamo le righe del documento
            Dim ListaRighe As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, TestataFattura.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Testo, "")

			'Stampo le righe del documento
			For Each Riga As PWKernel.FunzioniFattureProforma.RigaFatturaProforma In ListaRighe
				'Creazione della riga
				Row = Table.AddRow
				' MIO
				col = Row.AddCell
				' Data row cells repeat the header widths and paddings. The first cell alone has a
				' left border and the rest have only right borders, so adjacent rows form one
				' continuous grid.
				col.Width = New Siberix.Report.RelativeWidth(50)
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Paddings.Vertical = 3
				col.Paddings.Horizontal = 3
				col.Alignment.Vertical = Siberix.Report.Alignment.Middle
				Testo = col.AddText
				Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
				Testo.Style = StileTestoNeutro

				' Both billing line types show the product code and its description, while the
				' three order types show only the description. Any other TipoRiga matches no case
				' and leaves the article cell empty.
				Select Case Riga.TipoRiga
					Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_fatturazione, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_fatturazione_PreparazionePallet
						Testo.AddContent(Riga.Prodotto & " - " & Riga.DescrizioneProdotto)
					Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_ordine, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_ordine_PreparazionePallet, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_ordine_PreparazionePalletMovimenta
						Testo.AddContent(Riga.DescrizioneProdotto)
				End Select


				'Unità di misura
				col = Row.AddCell
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(5)
				col.Paddings.Vertical = 3
				col.Paddings.Horizontal = 3
				col.Alignment.Vertical = Siberix.Report.Alignment.Middle
				' Unit and quantity are shown only for the two line types that carry a
				' quantity.
				If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_fatturazione OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_ordine_PreparazionePalletMovimenta Then
					Testo = col.AddText
					Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
					Testo.Style = StileTestoNeutro
					Testo.AddContent(Riga.UnitaMisura)

				End If

				col = Row.AddCell
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(10)
				col.Paddings.Vertical = 3
				col.Paddings.Horizontal = 3
				col.Alignment.Vertical = Siberix.Report.Alignment.Middle
				If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_fatturazione OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_ordine_PreparazionePalletMovimenta Then
					Testo = col.AddText
					Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
					Testo.Style = StileTestoNeutro
					' The number of decimals comes from NumeroDecimaliQuantita.
					Testo.AddContent(Riga.Quantita.ToString("N" & NumeroDecimaliQuantita))
				End If

				col = Row.AddCell
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(10)
				col.Paddings.Vertical = 3
				col.Paddings.Horizontal = 3
				col.Alignment.Vertical = Siberix.Report.Alignment.Middle
				' The price is shown for every type except Prodotto_ordine_PreparazionePallet and
				' uses NumeroDecimaliValori. For example, 12.5 with the default of 2 prints as
				' 12.50 under an en-US culture.
				If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_ordine_PreparazionePallet Then
					Testo = col.AddText
					Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
					Testo.Style = StileTestoNeutro
					Testo.AddContent(Riga.Prezzo.ToString("N" & NumeroDecimaliValori))
				End If

				col = Row.AddCell
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(10)
				col.Paddings.Vertical = 3
				col.Paddings.Horizontal = 3
				col.Alignment.Vertical = Siberix.Report.Alignment.Middle
				Testo = col.AddText
				Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
				Testo.Style = StileTestoNeutro

				Dim stringaS As String
				stringaS = ""
				' Non-zero discounts are joined with commas. For example, 10, 0 and 5 give
				' "10.00%,5.00%" under an en-US culture. When Sconto1 is zero and a later discount
				' is not, the text starts with that discount.
				If Riga.Sconto1 <> 0 Then
					stringaS = stringaS & Riga.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
				End If
				If Riga.Sconto2 <> 0 Then
					stringaS = stringaS & If(stringaS = "", "", ",") & Riga.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
				End If
				If Riga.Sconto3 <> 0 Then
					stringaS = stringaS & If(stringaS = "", "", ",") & Riga.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
				End If


				Testo.AddContent(stringaS)

				col = Row.AddCell
				col.Width = New Siberix.Report.RelativeWidth(10)
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Paddings.Vertical = 3
				col.Paddings.Horizontal = 3
				col.Alignment.Vertical = Siberix.Report.Alignment.Middle
				Testo = col.AddText
				Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
				Testo.Style = StileTestoNeutro

				If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_ordine_PreparazionePallet Then
					' The net amount is the discounted unit price from
					' CalcolaPrezzoScontatoRigaFatturaProforma times the quantity. It is printed
					' with the culture's default "N" precision, not with a configured count: 12.50
					' × 4 prints 50.00. The same discounted price is fetched again below for the
					' VAT totals, so each line queries it twice.
					Testo.AddContent((FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave) * Riga.Quantita).ToString("N"))
				End If


				col = Row.AddCell
				col.Width = New Siberix.Report.RelativeWidth(5)
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Paddings.Vertical = 3
				col.Paddings.Horizontal = 3
				col.Alignment.Vertical = Siberix.Report.Alignment.Middle
				Testo = col.AddText
				Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
				Testo.Style = StileTestoNeutro

				Dim Esenzione As String
				Esenzione = ""
				' The VAT column shows the code's ESENZIONE value from an_assogiva when that value
				' is non-blank, and the VAT code itself otherwise. A blank code skips the lookup
				' and prints blank.
				If Trim(Riga.CodiceIva & "") <> "" Then
					Esenzione = Utility.GetCodeValue(DBData, "an_assogiva", Riga.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
				End If

				If (Esenzione & "").ToString.Trim <> "" Then
					Testo.AddContent(Esenzione)
				Else
					Testo.AddContent(Riga.CodiceIva)
				End If

				'Accumulo l'imponibile per codice IVA
				If ElencoImponibili.ContainsKey(Riga.CodiceIva) Then
					' A line whose VAT code is already a key adds its amount to the running total.
					' For example, if code A already holds 50.00 and this line contributes 20.00,
					' A becomes 70.00.
					Dim ImponibilePrecedente As Decimal = ElencoImponibili(Riga.CodiceIva)
					If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_ordine_PreparazionePallet Then
						ImponibilePrecedente += (FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave) * Riga.Quantita)
					Else
						' For Prodotto_ordine_PreparazionePallet the discounted price is added
						' once, not multiplied by the quantity, even though this type prints no
						' net amount in its row.
						ImponibilePrecedente += FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave)

					End If
					ElencoImponibili(Riga.CodiceIva) = ImponibilePrecedente
				Else
					' A new key is created only for a non-empty VAT code, so a line without a code
					' adds nothing to the summary.
					If Riga.CodiceIva <> "" Then
						Dim imponibile As Decimal = 0

						' Every line type but Prodotto_ordine_PreparazionePallet adds discounted
						' price × quantity, as its printed net amount does. For example, 12.50 × 4
						' adds 50.00.
						If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_ordine_PreparazionePallet Then
							imponibile = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave) * Riga.Quantita
						Else
							imponibile = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave)
						End If
						ElencoImponibili.Add(Riga.CodiceIva, imponibile)
					End If
				End If


				'Se la riga è di tipo distinta base devo stamparne i componenti della distinta
				If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_fatturazione Then
                    ' Only Prodotto_fatturazione lines are expanded into their components, and the
                    ' components print before the line's own notes.
                    PDF_Body_RigheDoc_Dati_EsplodiDistinta(DBData, Table, Riga)
				End If

				'Stampo in tabella la riga dettagliata
				PDF_Body_RigheDoc_Dati_RigaDettagliata(Table, Riga)
			Next

			'Cerco le note di fondo da stampare
			For Each NotaLista As FunzioniCommenti.Nota In ListaNoteDoc
				' Bottom notes use the same FATTURA test with POSIZIONE FONDO and the same
				' seven-cell row shape as the header notes.
				If (NotaLista.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (NotaLista.CampiCodice("FATTURA") & "").Trim = "true" Then
					'Creazione della riga della nota
					Row = Table.AddRow
					col = Row.AddCell
					col.Width = New Siberix.Report.RelativeWidth(50)
					col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Paddings.Vertical = 3
					col.Paddings.Horizontal = 3
					col.Alignment.Vertical = Siberix.Report.Alignment.Middle
					Testo = col.AddText
					Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
					Testo.Style = StileTestoNeutro
					Testo.AddContent(NotaLista.Nota)

					col = Row.AddCell
					col.Paddings.Vertical = 3
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Width = New Siberix.Report.RelativeWidth(5)

					col = Row.AddCell
					col.Paddings.Vertical = 3
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Width = New Siberix.Report.RelativeWidth(10)

					col = Row.AddCell
					col.Paddings.Vertical = 3
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Width = New Siberix.Report.RelativeWidth(10)

					col = Row.AddCell
					col.Paddings.Vertical = 3
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Width = New Siberix.Report.RelativeWidth(10)

					col = Row.AddCell
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Paddings.Vertical = 3
					col.Width = New Siberix.Report.RelativeWidth(10)

					col = Row.AddCell
					col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
					col.Paddings.Vertical = 3
					col.Width = New Siberix.Report.RelativeWidth(5)


				End If
			Next

			'Cerco gli acconti già attribuiti a quella fattura 
			Dim SQL As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
			' Advance payments already assigned to this invoice are read from dt_fatven_acco by
			' CHIAVEFATTURA. ODBC binds "?" markers by position, so the parameter's name plays no
			' part in matching.
			Dim SQLCommand As New Data.Odbc.OdbcCommand(SQL, DBData)
			SQLCommand.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
			Dim DataAdapter As New Data.Odbc.OdbcDataAdapter(SQLCommand)
			Dim dt As New Data.DataTable
			' Fill leaves an already open connection open, so DBData stays usable for the lookups
			' that follow.
			DataAdapter.Fill(dt)
			For Each Row1 As Object In dt.Rows
				Row = Table.AddRow
				col = Row.AddCell
				col.Width = New Siberix.Report.RelativeWidth(50)
				col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Paddings.Vertical = 3
				col.Paddings.Horizontal = 3
				col.Alignment.Vertical = Siberix.Report.Alignment.Middle
				Testo = col.AddText
				Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
				Testo.Style = StileTestoNeutro
				' Each advance payment prints a fixed Italian sentence with its DATA field, a
				' yyyyMMdd string shown as dd/MM/yyyy, followed by its VALORE field parsed as
				' Decimal and printed with "N". For example, a value of 150 shows as 150.00 under
				' an en-US culture. Only the description cell has text.
				Testo.AddContent("Già pagato con acconto in data " & DateTime.ParseExact(Row1("DATA"), "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(Row1("VALORE")).ToString("N"))

				col = Row.AddCell
				col.Paddings.Vertical = 3
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(5)

				col = Row.AddCell
				col.Paddings.Vertical = 3
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(10)

				col = Row.AddCell
				col.Paddings.Vertical = 3
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(10)

				col = Row.AddCell
				col.Paddings.Vertical = 3
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(10)

				col = Row.AddCell
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Paddings.Vertical = 3
				col.Width = New Siberix.Report.RelativeWidth(10)

				col = Row.AddCell
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Paddings.Vertical = 3
				col.Width = New Siberix.Report.RelativeWidth(5)
			Next

			' Stampa della nota di esenzione IVA.
			Dim DichiarazioneEsenzione As PWKernel.FunzioniElementi.DichiarazioneEsenzione
			DichiarazioneEsenzione = Nothing
			Dim FunzioniElementi As PWKernel.FunzioniElementi
			' A new local FunzioniElementi is created here, and it hides the class field of the
			' same name for the rest of this method.
			FunzioniElementi = New PWKernel.FunzioniElementi(Login)


			' Only a positive EsenzioneIVA fetches an exemption declaration. For -1 and for every
			' other value, DichiarazioneEsenzione keeps the Nothing assigned above.
			If TestataFattura.EsenzioneIVA > 0 Then
				DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIVA)
			ElseIf TestataFattura.EsenzioneIVA = -1 Then


			End If

			'prelevo la dichiarazione fissa che dev'essere aggiunta all'ultima pagina del documento 

			If DichiarazioneEsenzione.Codice > 0 Then
				' A declaration with a positive Codice adds one more row, after the advance
				' payments, carrying its Nota text in the first cell.
				Row = Table.AddRow
				col = Row.AddCell
				col.Width = New Siberix.Report.RelativeWidth(50)
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Paddings.Vertical = 3
				col.Paddings.Horizontal = 3
				col.Alignment.Vertical = Siberix.Report.Alignment.Middle
				Testo = col.AddText
				Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
				Testo.Style = StileTestoNeutro
				Testo.AddContent(DichiarazioneEsenzione.Nota)

				col = Row.AddCell
				col.Paddings.Vertical = 3
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(5)

				col = Row.AddCell
				col.Paddings.Vertical = 3
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(10)

				col = Row.AddCell
				col.Paddings.Vertical = 3
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(10)

				col = Row.AddCell
				col.Paddings.Vertical = 3
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				col.Width = New Siberix.Report.RelativeWidth(10)

				col = Row.AddCell
				col.Paddings.Vertical = 3
				col.Width = New Siberix.Report.RelativeWidth(10)
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

				col = Row.AddCell
				col.Paddings.Vertical = 3
				col.Width = New Siberix.Report.RelativeWidth(5)
				col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			End If

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

    ''' <summary>
    ''' Adds one indented row for each note of the given line whose RIPORTASUFATTURA field is the
    ''' trimmed text "true"; other notes are skipped. The note text goes into the first cell in
    ''' 7-point italics with a left padding of 8 instead of 3. The remaining six cells stay empty
    ''' with right borders, so the column grid continues.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Try
            'Dichiarazione degli oggetti della riga
            Dim Row As Siberix.Report.Table.IRow
            Dim col As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText   'definizione delle note
            'Preparazione stili 
            Dim StileNoteRighe As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)


            'Stampa le note della riga (Testo relativo ad un articolo)
            For Each Nota As FunzioniCommenti.Nota In RigaFattura.ListaNote

                ' The Then branch is empty, so matching notes are the ones drawn in the Else part.
                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").Trim <> "true" Then

                Else
                    '*************inizio nota ****************************************************************************
                    Row = Table.AddRow
                    col = Row.AddCell
                    col.Width = New Siberix.Report.RelativeWidth(50)
                    col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    col.Paddings.Vertical = 3
                    col.Paddings.Right = 3
                    col.Paddings.Left = 8
                    col.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Testo = col.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StileNoteRighe
                    ' The note is added as rich content rather than plain text, unlike the line
                    ' description above it.
                    Testo.AddRichContent(Nota.Nota)


                    col = Row.AddCell
                    col.Paddings.Vertical = 3
                    col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    col.Width = New Siberix.Report.RelativeWidth(5)

                    col = Row.AddCell
                    col.Paddings.Vertical = 3
                    col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    col.Width = New Siberix.Report.RelativeWidth(10)

                    col = Row.AddCell
                    col.Paddings.Vertical = 3
                    col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    col.Width = New Siberix.Report.RelativeWidth(10)

                    col = Row.AddCell
                    col.Paddings.Vertical = 3
                    col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    col.Width = New Siberix.Report.RelativeWidth(10)


                    col = Row.AddCell
                    col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    col.Paddings.Vertical = 3
                    col.Width = New Siberix.Report.RelativeWidth(10)

                    col = Row.AddCell
                    col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    col.Paddings.Vertical = 3
                    col.Width = New Siberix.Report.RelativeWidth(5)
                    '******************************************fine nota


                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the components of a billing line's product. FunzioniDistintaBase.RecuperaFigli is
    ''' asked for the children of RigaFattura.Prodotto, using the line's date and holder code. When
    ''' the list is empty, nothing is printed. Otherwise a heading row with the compostoda label
    ''' comes first, followed by one italic row per component with its code and description, its
    ''' unit and its quantity. The price, discount, amount and VAT cells are left empty.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Try
            'Dichiarazione degli oggetti della riga
            Dim Row As Siberix.Report.Table.IRow
            Dim col As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            'Preparazione stili 
            Dim StileNoteRighe As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            'Preparo gli oggetti che mi servono
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim FunzioniDistintaBase As New PWKernel.FunzioniDistintaBase(Login)
            Dim ListaDistinta As ArrayList = FunzioniDistintaBase.RecuperaFigli(DBData, RigaFattura.Prodotto, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, 1, False)

            'Stampo la nota di composto da 
            If ListaDistinta.Count > 0 Then
                'Creazione della riga 
                Row = Table.AddRow
                col = Row.AddCell
                col.Width = New Siberix.Report.RelativeWidth(50)
                col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Paddings.Vertical = 3
                col.Paddings.Right = 3
                col.Paddings.Left = 8
                col.Alignment.Vertical = Siberix.Report.Alignment.Middle

                ' MIO
                Testo = col.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StileNoteRighe
                ' compostoda is read with the plain indexer. A dictionary without it ends this
                ' method with a heading row that has only its first cell, and no component rows
                ' follow.
                Testo.AddContent(Language("compostoda"))

                col = Row.AddCell
                col.Paddings.Vertical = 3
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Width = New Siberix.Report.RelativeWidth(5)

                col = Row.AddCell
                col.Paddings.Vertical = 3
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Width = New Siberix.Report.RelativeWidth(10)

                col = Row.AddCell
                col.Paddings.Vertical = 3
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Width = New Siberix.Report.RelativeWidth(10)

                col = Row.AddCell
                col.Paddings.Vertical = 3
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Width = New Siberix.Report.RelativeWidth(10)

                col = Row.AddCell
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Paddings.Vertical = 3
                col.Width = New Siberix.Report.RelativeWidth(10)

                col = Row.AddCell
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Paddings.Vertical = 3
                col.Width = New Siberix.Report.RelativeWidth(5)
            End If

            For Each Figlio As PWKernel.FunzioniDistintaBase.DistintaBase In ListaDistinta
                'Descrizione prodotto
                Dim DescrizioneProdotto As String = ""

                'Aggiungo le informazioni del prodotto
                Dim TestataProdottoFiglio As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Figlio.Codice, True, True)

                'Salvataggio dati in testa al rigo del documento
                DescrizioneProdotto = TestataProdottoFiglio.Descrizione

                '*************inizio componente ****************************************************************************
                Row = Table.AddRow
                ' Each component's description comes from PrelevaProdotto on its code. The unit
                ' shown is the component product's own unit, not the invoice line's.
                col = Row.AddCell
                col.Width = New Siberix.Report.RelativeWidth(50)
                col.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Paddings.Vertical = 3
                col.Paddings.Right = 3
                col.Paddings.Left = 8
                col.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Testo = col.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StileNoteRighe
                Testo.AddContent(Figlio.Codice.ToString & " - " & DescrizioneProdotto)


                'Unità di misura
                col = Row.AddCell
                col.Paddings.Vertical = 3
                col.Paddings.Horizontal = 3
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Width = New Siberix.Report.RelativeWidth(5)
                Testo = col.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StileNoteRighe
                Testo.AddContent(TestataProdottoFiglio.UnitaMisura)

                col = Row.AddCell
                col.Paddings.Vertical = 3
                col.Paddings.Horizontal = 3
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Width = New Siberix.Report.RelativeWidth(10)
                Testo = col.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StileNoteRighe
                ' The component quantity is the coefficient times the invoice line quantity. It
                ' always prints with two decimals, whatever NumeroDecimaliQuantita says:
                ' coefficient 2 on a line of 3 prints 6.00 under an en-US culture.
                Testo.AddContent(Decimal.Parse(CDec(Figlio.Coefficiente * RigaFattura.Quantita)).ToString("N2"))

                col = Row.AddCell
                col.Paddings.Vertical = 3
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Width = New Siberix.Report.RelativeWidth(10)

                col = Row.AddCell
                col.Paddings.Vertical = 3
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Width = New Siberix.Report.RelativeWidth(10)


                col = Row.AddCell
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Paddings.Vertical = 3
                col.Width = New Siberix.Report.RelativeWidth(10)

                col = Row.AddCell
                col.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                col.Paddings.Vertical = 3
                col.Width = New Siberix.Report.RelativeWidth(5)
                '******************************************fine componente

            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

	'********************************************************

	Private Sub PDF_Body_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma)
		Try
			'Preparazione degli stili
			Dim StileTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

			' Sets the line table's divider: a cell 20 units high with a top border and centred
			' fixed Italian text saying the list continues on the next page. The text is not taken
			' from Language.
			Dim Divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
			Divider.Height = New Siberix.Report.FixedHeight(20.0F)
			Divider.Inner = True

			Dim Cella As Siberix.Report.Table.ICell = Divider.AddCell
			Dim tabella As Siberix.Report.Table.ITable = Cella.AddTable
			tabella.Spacings.All = 0
			tabella.Paddings.All = 0
			Dim Riga As Siberix.Report.Table.IRow = tabella.AddRow
			Dim colonna As Siberix.Report.Table.ICell = Riga.AddCell

			colonna.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			colonna.Alignment.Vertical = Siberix.Report.Alignment.Middle

			Dim TestoFinale As Siberix.Report.Text.IText = colonna.AddText
			TestoFinale.Style = StileTesto
			TestoFinale.Alignment = Siberix.Report.TextAlignment.Center
			TestoFinale.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub


	''' <summary>
	''' Appends the closing row to the outer body table: a row of fixed height 40, split into the
	''' VAT summary, the due dates, the total label and the total value. The VAT summary turns each
	''' entry of ElencoImponibili into one line and sums the rounded VAT into ValoreImposta. That
	''' sum feeds both the computed due dates and the printed total, so the summary must be built
	''' before those two parts.
	''' </summary>
	Private Sub PDF_Body_TabellaFooter(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
		Try
			Dim StileTitoloGrande As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
			Dim StileTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
			Dim PiccoloTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
			Dim VerySmallText As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

			'Creo la colonna che conterrà la tabella
			Dim Row As Siberix.Report.Table.IRow
			Dim Text As Siberix.Report.Text.IText

			'Creazione pagina per il riepilogo IVA
			Dim Row1 As Siberix.Report.Table.IRow = Table.AddRow
			Row1.Height = New Siberix.Report.FixedHeight(40.0F)

			'Creazione delle colonne del report esposto in questa tabella
			Dim Column As Siberix.Report.Table.ICell = Row1.AddCell
			' The widths are 45 here, 30 for the due dates, then 10 and 15 for the total. Both
			' branches at the end add those last two cells, so the row always has four parts
			' adding up to 100.
			Column.Width = New Siberix.Report.RelativeWidth(45)
			Column.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Column.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Column.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Column.Paddings.Vertical = 1
			Column.Paddings.Horizontal = 1
			Column.Alignment.Vertical = Siberix.Report.Alignment.Top

			'Definizione della tabella secondaria contenente il riepilogo IVA
			Dim TabellaRiepilogo As Siberix.Report.Table.ITable = Column.AddTable
			Dim RigaRiepilogo As Siberix.Report.Table.IRow = TabellaRiepilogo.AddRow
			'Stampo l'intestazione della tabella secondaria con le 3 colonne
			Dim Cella As Siberix.Report.Table.ICell
			Cella = RigaRiepilogo.AddCell
			Cella.Paddings.Vertical = 1
			Cella.Paddings.Horizontal = 1
			Cella.Width = New Siberix.Report.RelativeWidth(50)
			Dim Testo As Siberix.Report.Text.IText = Cella.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Testo.Style = PiccoloTesto
			' The VAT column title is the same jalvevio_iva label used in the line header,
			' upper-cased here.
			Testo.AddContent(Language("jalvevio_iva").ToUpper)

			Cella = RigaRiepilogo.AddCell
			Cella.Paddings.Vertical = 1
			Cella.Paddings.Horizontal = 1
			Cella.Width = New Siberix.Report.RelativeWidth(25)
			Testo = Cella.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
			Testo.Style = PiccoloTesto
			Testo.AddContent(Language("jalvevio_imponibile"))

			Cella = RigaRiepilogo.AddCell
			Cella.Paddings.Vertical = 1
			Cella.Paddings.Horizontal = 1
			Cella.Width = New Siberix.Report.RelativeWidth(25)
			Testo = Cella.AddText
			Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
			Testo.Style = PiccoloTesto
			Testo.AddContent(Language("jalvevio_imposta"))

			Dim ValoreImposta As Decimal = 0

			If Not ElencoImponibili Is Nothing Then
				' Hashtable enumeration does not follow insertion order, so VAT codes may appear
				' in any order rather than in the order their first line was printed.
				Dim EnumeratoreElementi = ElencoImponibili.GetEnumerator
				While EnumeratoreElementi.MoveNext()
					RigaRiepilogo = TabellaRiepilogo.AddRow
					Cella = RigaRiepilogo.AddCell
					Cella.Paddings.Vertical = 1
					Cella.Paddings.Horizontal = 1
					Cella.Width = New Siberix.Report.RelativeWidth(60)
					Text = Cella.AddText
					Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
					Text.Style = VerySmallText

					'Stampo la prima colonna con la descrizione del raggruppamento
					'Stampo l'aliquota iva
					Dim DescrizioneEsenzione As String = Utility.GetCodeValue(DBData, "an_assogiva", EnumeratoreElementi.Current.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
					' When the code has a non-blank DESCRIZIONEAGGIUNTIVA, the text is rich
					' content: the code, that extra description, a <br> line break and the
					' DESCRIZIONE. Otherwise it is the plain code and DESCRIZIONE, or a single
					' space for an empty key.
					If Trim(DescrizioneEsenzione & "") <> "" Then
						Text.AddRichContent(EnumeratoreElementi.Current.key.ToString & " - " & DescrizioneEsenzione & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", EnumeratoreElementi.Current.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
					Else
						If EnumeratoreElementi.Current.key.ToString <> "" Then
							Text.AddContent(EnumeratoreElementi.Current.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", EnumeratoreElementi.Current.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
						Else
							Text.AddContent(" ")
						End If

					End If

					'Calcolo del valore imponibile
					Dim Imponibile As Decimal
					' The taxable amount is the value accumulated for this code while the lines
					' were drawn, and it prints with "N" in the middle column.
					Imponibile = EnumeratoreElementi.Current.value
					Dim Aliquota As Decimal
					Aliquota = Utility.GetCodeValue(DBData, "an_assogiva", EnumeratoreElementi.Current.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1)
					' VAT per code is the taxable amount divided by 100, times the ALIQUOTA read
					' from an_assogiva, rounded to 2 places with midpoints away from zero.
					' Example: 123.45 at 22 gives 27.159, printed as 27.16; 2.50 at 5 gives
					' exactly 0.125, which rounds to 0.13.
					Dim ValoreIva As Decimal = Imponibile / 100 * Aliquota
					ValoreIva = Math.Round(ValoreIva, 2, MidpointRounding.AwayFromZero)
					' ValoreImposta adds up the already rounded amounts. Two codes each worth
					' 0.125 therefore give 0.26, not the 0.25 that rounding the combined sum would
					' give.
					ValoreImposta += ValoreIva

					Cella = RigaRiepilogo.AddCell
					Cella.Paddings.Vertical = 1
					Cella.Paddings.Horizontal = 1
					Cella.Width = New Siberix.Report.RelativeWidth(20)
					Text = Cella.AddText
					Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
					Text.Style = VerySmallText
					Text.AddContent(Imponibile.ToString("N"))

					Cella = RigaRiepilogo.AddCell
					Cella.Paddings.Vertical = 1
					Cella.Paddings.Horizontal = 1
					Cella.Width = New Siberix.Report.RelativeWidth(20)
					Text = Cella.AddText
					Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
					Text.Style = VerySmallText
					Text.AddContent(ValoreIva.ToString("N"))
				End While
			End If


			'Creazione della sezione con le scadenze
			Column = Row1.AddCell
			Column.Width = New Siberix.Report.RelativeWidth(30)
			Column.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Column.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
			Column.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

			Column.Paddings.Vertical = 1
			Column.Paddings.Horizontal = 1
			Column.Alignment.Vertical = Siberix.Report.Alignment.Top

			'Definizione della tabella secondaria per le scadenze
			Dim TabellaScadenze As Siberix.Report.Table.ITable = Column.AddTable
			' The due-date table starts with its title row; every row after it holds two cells of
			' width 50.
			Row = TabellaScadenze.AddRow
			'Stampo il titolo della tabella scadenze
			Cella = Row.AddCell
			Cella.Paddings.Vertical = 1
			Cella.Paddings.Horizontal = 1
			Cella.Width = New Siberix.Report.RelativeWidth(100)
			Text = Cella.AddText
			Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
			Text.Style = PiccoloTesto
			Text.AddContent(Language("jalvevio_scadenze"))

			'Stampa le scadenze
			'********************************************************************
			'Richiamo il metodo che mi calcola le scadenze in base al contratto
			Dim clsmp As New PWKernel.FunzioniModalitaPagamento(Login)
			Dim i As Integer = 1
			'Definisco la lista in cui salvo le scadenze estratte
			If TestataFattura.Chiave > 0 Then
				'Ricerco gli acconti già assegnati a questa fattura
				Dim SQL As String
				' The sum of this invoice's advance payments is read first. With no matching rows,
				' SUM yields NULL, which arrives as DBNull.Value and leaves Totaleacconti at 0.
				SQL = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
				Dim SOMMACOMMAND As New Data.Odbc.OdbcCommand(SQL, DBData)
				SOMMACOMMAND.Parameters.AddWithValue("@CHIAVEFATTURA", CStr(TestataFattura.Chiave))
				Dim Sommaacconti As Object = SOMMACOMMAND.ExecuteScalar
				Dim Totaleacconti As Decimal = 0
				If Sommaacconti IsNot DBNull.Value Then
					Totaleacconti = Sommaacconti
				End If


				'Calcolo le scadenze associate al documento 
				Dim ListaScadenze As ArrayList = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFattura.Chiave)


				' Stored due dates for the invoice take precedence. Only when that list is Nothing
				' or empty are due dates computed from the payment mode in the Else branch.
				If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
					If ListaScadenze.Count >= 1 Then
						Row = TabellaScadenze.AddRow
						Cella = Row.AddCell
						Cella.Paddings.Vertical = 1
						Cella.Paddings.Horizontal = 1
						Cella.Width = New Siberix.Report.RelativeWidth(50)
						Text = Cella.AddText
						Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
						Text.Style = VerySmallText

						' Up to six due dates are laid out in three rows of two: the first column
						' holds dates 1 to 3 and the second holds dates 4 to 6. With five dates
						' the rows are (1,4), (2,5) and (3, blank); with two they are (1, blank)
						' and (2, blank). Entries after the sixth get no cell. Each entry shows
						' its yyyyMMdd date as dd/MM/yyyy, then its Importo with "N".
						Dim scadenza As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = ListaScadenze(0)
						Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza.Importo.ToString("N"))

						If ListaScadenze.Count >= 4 Then
							Cella = Row.AddCell
							Cella.Paddings.Vertical = 1
							Cella.Paddings.Horizontal = 1
							Cella.Width = New Siberix.Report.RelativeWidth(50)
							Text = Cella.AddText
							Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
							Text.Style = VerySmallText

							scadenza = ListaScadenze(3)
							Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza.Importo.ToString("N"))
						Else
							Cella = Row.AddCell
							Cella.Paddings.Vertical = 1
							Cella.Paddings.Horizontal = 1
							Cella.Width = New Siberix.Report.RelativeWidth(50)
							Text = Cella.AddText
							Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
							Text.Style = VerySmallText
							Text.AddContent(" ")
						End If
					End If
					If ListaScadenze.Count >= 2 Then
						Row = TabellaScadenze.AddRow
						Cella = Row.AddCell
						Cella.Paddings.Vertical = 1
						Cella.Paddings.Horizontal = 1
						Cella.Width = New Siberix.Report.RelativeWidth(50)
						Text = Cella.AddText
						Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
						Text.Style = VerySmallText

						Dim scadenza As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = ListaScadenze(1)
						Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza.Importo.ToString("N"))

						If ListaScadenze.Count >= 5 Then
							Cella = Row.AddCell
							Cella.Paddings.Vertical = 1
							Cella.Paddings.Horizontal = 1
							Cella.Width = New Siberix.Report.RelativeWidth(50)
							Text = Cella.AddText
							Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
							Text.Style = VerySmallText

							scadenza = ListaScadenze(4)
							Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza.Importo.ToString("N"))
						Else
							Cella = Row.AddCell
							Cella.Paddings.Vertical = 1
							Cella.Paddings.Horizontal = 1
							Cella.Width = New Siberix.Report.RelativeWidth(50)
							Text = Cella.AddText
							Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
							Text.Style = VerySmallText
							Text.AddContent(" ")
						End If
					End If
					If ListaScadenze.Count >= 3 Then
						Row = TabellaScadenze.AddRow
						Cella = Row.AddCell
						Cella.Paddings.Vertical = 1
						Cella.Paddings.Horizontal = 1
						Cella.Width = New Siberix.Report.RelativeWidth(50)
						Text = Cella.AddText
						Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
						Text.Style = VerySmallText

						Dim scadenza As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = ListaScadenze(2)
						Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza.Importo.ToString("N"))

						If ListaScadenze.Count >= 6 Then
							Cella = Row.AddCell
							Cella.Paddings.Vertical = 1
							Cella.Paddings.Horizontal = 1
							Cella.Width = New Siberix.Report.RelativeWidth(50)
							Text = Cella.AddText
							Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
							Text.Style = VerySmallText

							scadenza = ListaScadenze(5)
							Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza.Importo.ToString("N"))
						Else
							Cella = Row.AddCell
							Cella.Paddings.Vertical = 1
							Cella.Paddings.Horizontal = 1
							Cella.Width = New Siberix.Report.RelativeWidth(50)
							Text = Cella.AddText
							Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
							Text.Style = VerySmallText
							Text.AddContent(" ")
						End If
					End If
				Else
					' Computed due dates: CalcoloScadenze receives the invoice date, the payment
					' mode, the invoice Totale minus the advance payments, the VAT total from the
					' summary and the holder's financial attributes. For example, Totale 1000.00
					' with 200.00 already paid as advances passes 800.00 as the base, and the VAT
					' is passed separately.
					Dim listascadenze2 As ArrayList = clsmp.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - Totaleacconti, ValoreImposta, Intestatario.AttributiFinanziari, 0, 0)
					If Not listascadenze2 Is Nothing AndAlso listascadenze2.Count > 0 Then
						If listascadenze2.Count >= 1 Then
							Row = TabellaScadenze.AddRow
							Cella = Row.AddCell
							Cella.Paddings.Vertical = 1
							Cella.Paddings.Horizontal = 1
							Cella.Width = New Siberix.Report.RelativeWidth(50)
							Text = Cella.AddText
							Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
							Text.Style = VerySmallText

							Dim scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = listascadenze2(0)

							' Each computed instalment prints as its rate plus its VAT share, in
							' the same three-rows-of-two layout as the stored dates.
							Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))

							If listascadenze2.Count >= 4 Then
								Cella = Row.AddCell
								Cella.Paddings.Vertical = 1
								Cella.Paddings.Horizontal = 1
								Cella.Width = New Siberix.Report.RelativeWidth(50)
								Text = Cella.AddText
								Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
								Text.Style = VerySmallText

								scadenza = listascadenze2(3)
								Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))
							Else
								Cella = Row.AddCell
								Cella.Paddings.Vertical = 1
								Cella.Paddings.Horizontal = 1
								Cella.Width = New Siberix.Report.RelativeWidth(50)
								Text = Cella.AddText
								Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
								Text.Style = VerySmallText
								Text.AddContent(" ")
							End If
						End If
						If listascadenze2.Count >= 2 Then
							Row = TabellaScadenze.AddRow
							Cella = Row.AddCell
							Cella.Paddings.Vertical = 1
							Cella.Paddings.Horizontal = 1
							Cella.Width = New Siberix.Report.RelativeWidth(50)
							Text = Cella.AddText
							Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
							Text.Style = VerySmallText

							Dim scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = listascadenze2(1)
							Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))

							If listascadenze2.Count >= 5 Then
								Cella = Row.AddCell
								Cella.Paddings.Vertical = 1
								Cella.Paddings.Horizontal = 1
								Cella.Width = New Siberix.Report.RelativeWidth(50)
								Text = Cella.AddText
								Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
								Text.Style = VerySmallText

								scadenza = listascadenze2(4)
								Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))
							Else
								Cella = Row.AddCell
								Cella.Paddings.Vertical = 1
								Cella.Paddings.Horizontal = 1
								Cella.Width = New Siberix.Report.RelativeWidth(50)
								Text = Cella.AddText
								Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
								Text.Style = VerySmallText
								Text.AddContent(" ")
							End If
						End If
						If listascadenze2.Count >= 3 Then
							Row = TabellaScadenze.AddRow
							Cella = Row.AddCell
							Cella.Paddings.Vertical = 1
							Cella.Paddings.Horizontal = 1
							Cella.Width = New Siberix.Report.RelativeWidth(50)
							Text = Cella.AddText
							Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
							Text.Style = VerySmallText

							Dim scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = listascadenze2(2)
							Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))

							If listascadenze2.Count >= 6 Then
								Cella = Row.AddCell
								Cella.Paddings.Vertical = 1
								Cella.Paddings.Horizontal = 1
								Cella.Width = New Siberix.Report.RelativeWidth(50)
								Text = Cella.AddText
								Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
								Text.Style = VerySmallText

								scadenza = listascadenze2(5)
								Text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))
							Else
								Cella = Row.AddCell
								Cella.Paddings.Vertical = 1
								Cella.Paddings.Horizontal = 1
								Cella.Width = New Siberix.Report.RelativeWidth(50)
								Text = Cella.AddText
								Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
								Text.Style = VerySmallText
								Text.AddContent(" ")
							End If
						End If
					End If
				End If
			End If

			'Aggiungo le celle del totale
			If TestataFattura.Chiave > 0 Then
				' GeneraStampa rejects keys of zero or less before any layout, so on the path
				' through this class this branch is the one that runs.
				Cella = Row1.AddCell
				Cella.Width = New Siberix.Report.RelativeWidth(10)
				Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
				Text = Cella.AddText
				Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
				Text.Style = StileTitoloGrande
				' Unlike most labels, a missing jalvevio_totale key falls back to the key text
				' itself instead of throwing.
				If Language.ContainsKey("jalvevio_totale") Then
					Text.AddContent(Language("jalvevio_totale"))
				Else
					Text.AddContent("jalvevio_totale")
				End If

				Text.AddContent(": ")

				Cella = Row1.AddCell
				Cella.Width = New Siberix.Report.RelativeWidth(15)
				Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
				Text = Cella.AddText
				Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
				Text.Style = StileTesto
				' The printed total is the invoice Totale plus the rounded VAT from the summary,
				' prefixed by the currency code and shown with two decimals. For example, Totale
				' 1000.00 with ValoreImposta 220.00 and Valuta EUR prints "EUR 1,220.00" under an
				' en-US culture. The advance payments listed among the lines do not change this
				' figure.
				Text.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(CDec(TestataFattura.Totale + ValoreImposta)).ToString("N2"))
			Else
				' With no positive key, the label and value cells are still added, each holding a
				' single space, so the row keeps its four parts.
				Cella = Row1.AddCell
				Cella.Width = New Siberix.Report.RelativeWidth(10)
				Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
				Text = Cella.AddText
				Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
				Text.Style = StileTitoloGrande
				Text.AddContent(" ")

				Cella = Row1.AddCell
				Cella.Width = New Siberix.Report.RelativeWidth(15)
				Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
				Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
				Text = Cella.AddText
				Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
				Text.Style = StileTesto
				Text.AddContent(" ")
			End If

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

#End Region


End Class
