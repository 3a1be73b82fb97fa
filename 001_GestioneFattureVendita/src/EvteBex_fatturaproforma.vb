' Builds a pro-forma invoice as a PDF file with the Siberix report library, reading the invoice
' and its related records through two ODBC connections. GeneraStampa opens the company and system
' databases, loads the invoice header and the holder's legal-seat record, and passes them to PDF.
' PDF picks the label dictionary, adds an A4 section with the shared header and footer, and calls
' the body builders. The body builders draw the customer block, the line table, notes and
' deposits, and add each line's taxable amount to a Hashtable keyed by VAT code. PDF_Footer_Dati
' then reads that Hashtable to compute tax, due dates and totals, so the body must be built before
' the footer data. Nearly every builder catches and logs its own exceptions, so one failing part
' leaves its block incomplete while the rest of the page is still produced.
Imports System.Data.Odbc
Imports PWKernel
Imports Siberix.Report
Imports Siberix.Report.Table
Imports TelnoVan.TelnoVan
Imports Siberix.Report.Cell

''' <summary>
''' An instance keeps the login, the helper objects and the decimal settings for its whole life.
''' Language is reassigned on every PDF call, so an instance that renders several invoices in turn
''' uses the dictionary chosen by the most recent call.
''' </summary>
Public Class Evtebex_FatturaProforma

#Region "Dichiarazione Variabili"

    ''' <summary>
    ''' Supplies the connection strings (DBAziendaString, DBString, DBGlobalString) and the user
    ''' name written with each logged exception; every helper object below is built from this same
    ''' value.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Maps label keys such as best_numero to display text. PDF fills it; every other render method
    ''' only reads it. If a render method runs before PDF has set it, the first ContainsKey call
    ''' throws on Nothing, and that method's handler logs the error.
    ''' </summary>
    Private Language As System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Dictionary location handed unchanged to Utility.GetDictionary when PDF loads the Italian or
    ''' English labels.
    ''' </summary>
    Private IndirizzoDictionary As String
    Private FunzioniFattureProforma As FunzioniFattureProforma
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniModalitaPagamento As PWKernel.FunzioniModalitaPagamento
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Private FunzioniScadenziari As PWKernel.FunzioniScadenziari
    Private FunzioniLingue As PWKernel.FunzioniLingue
    ''' <summary>
    ''' Font family for every text style built in this class; only the sizes and weights differ from
    ''' one block to another.
    ''' </summary>
    Private Carattere As String = "Verdana"
    ''' <summary>
    ''' These three counts become "N" format specifiers. With the default of 2, a price of 1234.5
    ''' becomes "N2" and prints as 1,234.50, with separators from the current culture. Values covers
    ''' prices, amounts, taxes and deadlines; Quantita covers quantities; Sconti covers the discount
    ''' percentages.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' One row of the VAT summary: a description plus taxable amount and tax. PDF_Footer_Dati fills
    ''' these from the per-code totals and StampaCellaIva prints them in list order.
    ''' </summary>
    Private Structure DescIvaImponibileImposto

        Public Desc As String
        Public Imponibile As Decimal
        Public Imposta As Decimal

    End Structure

#End Region

#Region "Funzione New"

    ''' <summary>
    ''' Builds the utility object and each helper from the same login, then sets the decimal counts.
    ''' The parameter dictionary can override the counts; the labels are not loaded here.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String,
                   ByVal ListaParametri As System.Collections.Generic.Dictionary(Of String, String))

        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Me.Login)
        Me.IndirizzoDictionary = IndirizzoDictionaryValue

        Me.FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Me.Login)
        Me.FunzioniElementi = New PWKernel.FunzioniElementi(Me.Login)
        Me.FunzioniProdotti = New PWKernel.FunzioniProdotti(Me.Login)
        Me.FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Me.Login)
        Me.FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Me.Login)
        Me.FunzioniScadenziari = New PWKernel.FunzioniScadenziari(Me.Login)
        Me.FunzioniLingue = New PWKernel.FunzioniLingue(Me.Login)

        ' Default of two decimals for all three kinds of number, used whenever the matching
        ' parameter is missing or blank.
        Me.NumeroDecimaliQuantita = 2
        Me.NumeroDecimaliSconti = 2
        Me.NumeroDecimaliValori = 2

        ' A parameter is applied only when its key exists and its value is not blank. For example,
        ' NUMERODECIMALIVALORI = "3" turns every value cell into "N3". A non-numeric value makes
        ' Integer.Parse throw a FormatException, and since the constructor has no handler, the
        ' exception reaches whoever creates the object.
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") Then

            If (Not String.IsNullOrWhiteSpace(ListaParametri("NUMERODECIMALIVALORI"))) Then

                Me.NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))

            End If

        End If

        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") Then

            If (Not String.IsNullOrWhiteSpace(ListaParametri("NUMERODECIMALIQUANTITA"))) Then

                Me.NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))

            End If

        End If

        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") Then

            If (Not String.IsNullOrWhiteSpace(ListaParametri("NUMERODECIMALISCONTI"))) Then

                Me.NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))

            End If

        End If

    End Sub

#End Region

#Region "Generazione Della Stampa"

    ''' <summary>
    ''' Produces the PDF for one pro-forma invoice key. On success it returns the file path passed
    ''' through Utility.CryptData; on any exception caught here it logs the error and returns an
    ''' empty string.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String

        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBSys As New System.Data.Odbc.OdbcConnection
        Dim NomeReport As String

        Try

            ' Two connections stay open together: DBData (company database) serves invoices,
            ' registries, notes and deposits, and DBSys (system database) serves the shared header
            ' and footer and the company bank details. Both must be open before PDF runs, because
            ' PDF and its helpers only receive them.
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            DBSys.ConnectionString = Me.Login.DBString
            DBSys.Open()

            ' A header whose Chiave is zero or negative counts as not found. The thrown message
            ' includes the key, so key 42 yields "er_RecuperaTestataFatturaProforma_42", which is
            ' logged before the empty string is returned.
            Dim TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = Me.FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, ChiaveFattura)

            If (TestataFattura.Chiave <= 0) Then

                Throw New Exception("er_RecuperaTestataFatturaProforma_" & ChiaveFattura)

            End If

            ' Holder record at its legal seat (SedeLegale). PDF uses its Nazione to choose the
            ' dictionary, and PDF_Footer_Dati uses its AttributiFinanziari when due dates must be
            ' calculated. The body fetches the billing-seat record on its own.
            Dim Elemento As PWKernel.FunzioniElementi.AnagraficaElementi = Me.FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SedeLegale, False, False, False, False, False)

            ' The file name is "FTP_" plus the invoice number and date joined by an underscore,
            ' cleaned for file-name use. Number 15 with a yyyyMMdd date gives FTP_15_<date>.pdf.
            NomeReport = "FTP_" & Me.Utility.ValidateString(TestataFattura.NumeroFattura & "_" & TestataFattura.DataFattura, TelnoVan.TelnoVan.MatchType.NomeFile) & ".pdf"

            ' The generic folder from CreatePath is joined with the name, which is cleaned a
            ' second time before joining.
            Dim PathReport As String = Me.Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & Me.Utility.ValidateString(NomeReport, TelnoVan.TelnoVan.MatchType.NomeFile)

            'Creazione Della Stampa In PDF

            Dim MioReport As Siberix.Report.Report = New Siberix.Report.Report()

            ' PDF catches and logs its own exceptions, so Publish still runs and a file is written
            ' even when part of the layout failed. The empty-string result therefore only signals
            ' failures outside PDF: opening connections, loading the header, resolving the path or
            ' publishing.
            Me.PDF(DBData, DBSys, MioReport, TestataFattura, Elemento)

            'Pubblica Report

            MioReport.Publish(PathReport, Siberix.Report.FileFormat.PDF)

            ' Closing here covers the success path; the Finally block below checks the state again
            ' for every exit.
            DBData.Close()
            DBSys.Close()

            ' The caller receives the encrypted form of the path rather than the path itself.
            Return Me.Utility.CryptData(PathReport)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return ""
        Finally

            ' Closes whichever connection is still open on any exit. This includes the case where
            ' DBData opened and DBSys then failed to open.
            If (DBData.State <> ConnectionState.Closed) Then
                DBData.Close()
            End If

            If (DBSys.State <> ConnectionState.Closed) Then
                DBSys.Close()
            End If

        End Try

    End Function

#End Region

#Region "Generazione Della Stampa"

    ''' <summary>
    ''' Fills an existing report in a fixed order: dictionary, A4 portrait section, shared header,
    ''' body container, shared footer, then totals inside the same container. The order matters
    ''' because PDF_Body fills the ElencoImponibili table that PDF_Footer_Dati reads. Any exception
    ''' is logged and swallowed, so the caller publishes whatever was built up to that point.
    ''' </summary>
    Public Sub PDF(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBsys As System.Data.Odbc.OdbcConnection,
                   ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            ' Nation codes 0 and 82 load the "it" dictionary; any other code loads "en". The
            ' result is stored in the shared Language field that every label lookup below reads.
            If Intestatario.Nazione <> 0 AndAlso (Intestatario.Nazione <> 82) Then

                'Recupero Dizionario

                Language = Me.Utility.GetDictionary("en", Me.IndirizzoDictionary, "application")

            Else

                'Recupero Dizionario

                Language = Me.Utility.GetDictionary("it", Me.IndirizzoDictionary, "application")

            End If

            'Creazione Della Stampa In PDF

            Dim Section As Siberix.Report.Section.ISection = Report.AddSection

            'Inizializziazione A4

            Section.PageSize = Siberix.Report.PageSizes.A4
            ' Portrait A4 is set before content is added; the body and footer widths below are
            ' relative, so they scale to this page.
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            'Aggiunta Dell'Header
            Dim ElencoImponibili As New System.Collections.Hashtable
            ' ElencoImponibili, created just above, is the Hashtable that PDF_Body fills with VAT
            ' code to taxable sum and that PDF_Footer_Dati reads afterwards. If the body fails
            ' before reaching the lines, the VAT summary stays empty and the tax total is zero.
            Dim HF As New PWKernel.Report(Me.Login)

            ' The shared header block comes from the kernel report helper and reads the system
            ' database; the two trailing arguments are passed as empty strings.
            HF.Evtebex_Header_V(Section, DBsys, "", "")

            'Aggiunta Del Body
            Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")

            'Body Della Pagina

            Me.PDF_Body(DBData, DBsys, Container, TestataFattura, Intestatario, ElencoImponibili)

            'Creazione Del Footer

            Dim FT As New PWKernel.Report(Me.Login)

            ' The shared footer receives the holder's language code from the legal-seat record. No
            ' document table is passed (Nothing) and the final argument is zero.
            FT.Evtebex_Footer_V(DBsys, Section, Nothing, Intestatario.Lingua, "", 0)

            ' The totals block goes into the same container as the body, after it, so it appears
            ' below the line table.
            Me.PDF_Footer_Dati(DBData, Container, TestataFattura, ElencoImponibili, Intestatario)


        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the full-width outer table for the body, with 20-point margins on top and sides and 5
    ''' at the bottom, and delegates all content to PDF_Body_Dati. ElencoImponibili passes straight
    ''' through to the line renderer.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBSys As System.Data.Odbc.OdbcConnection,
                         ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef ElencoImponibili As System.Collections.Hashtable)

        Try

            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable

            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            'Body Pagina
            Me.PDF_Body_Dati(DBData, DBSys, TablePrincipale, TestataFattura, ElencoImponibili)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Nests one table inside a single cell of the outer table. It then checks that the holder
    ''' exists at its billing seat and fills that nested table with the header block first and the
    ''' line table second. The billing-seat record is the one handed to the line renderer for
    ''' choosing product descriptions by language.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBSys As System.Data.Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable,
                              ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoImponibili As System.Collections.Hashtable)

        Try

            Dim Row As IRow = TablePrincipale.AddRow
            Dim Cel As ICell = Row.AddCell

            Dim Table As ITable = Cel.AddTable

            ' Zero spacing, so the header block and the line table sit directly against each other
            ' inside the outer cell's margins.
            Table.Spacings.All = 0

            'Body Dati

            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = Me.FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.SedeFatturazione, False, True, False, False, False)

            ' A blank Codice means the holder could not be loaded. The exception is caught just
            ' below, so neither the header block nor any lines are drawn, and ElencoImponibili
            ' stays empty for the footer.
            If ((Intestatario.Codice & "").Trim = "") Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            ' The call order decides the layout: the customer and payment block comes first, then
            ' the line table, both inside the same nested table.
            PDF_Body_Dati_Intestazione(DBData, DBSys, Table, TestataFattura)

            PDF_Body_Dati_RigheDoc(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the document header inside the nested table's repeating header cell. The rows are:
    ''' title; causale, number and date; address captions; delivery and billing boxes; payment
    ''' method; bank details. Each label is looked up in Language and each coded value is turned
    ''' into a description through the company database.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBSys As System.Data.Odbc.OdbcConnection,
                                           ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma)

        Try

            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleIntestazioneCampo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StyleDettaglio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleIntestazioneDettaglio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim Styletotali As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.LightGray)
            Dim PIVA As String = ""

            'Vettore Dell'Intestazione
            Dim Header As IHeader = TablePrincipale.Header
            ' Everything added to this header cell belongs to the table header, which is flagged
            ' to repeat. The whole customer block is therefore tied to the table header rather
            ' than placed as a one-off row.
            Header.Repeat = True
            Dim Cell As ICell = Header.AddCell()
            Dim Text As Siberix.Report.Text.IText
            Dim Causale As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""

            'Dati Testata

            'Cliente Fatturazione
            Dim IntestatarioFattura As PWKernel.FunzioniElementi.AnagraficaElementi = Me.FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.SedeFatturazione, False, True, False, False, False)

            ' A blank Codice for the billing-seat holder stops the header here; the handler logs
            ' it, and the rows already added stay on the page.
            If ((IntestatarioFattura.Codice & "").Trim = "") Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            Dim Table As ITable = Cell.AddTable()
            Dim Row As IRow = Table.AddRow()
            Dim Cel As ICell = Row.AddCell()
            Cel.Paddings.Vertical = 10
            Cel.Paddings.Horizontal = 3
            Cel.Width = New Siberix.Report.RelativeWidth(100)
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleTitolo
            ' Every label in this class follows this pattern: if the dictionary lacks the key, the
            ' raw key itself is printed. A missing translation therefore shows up as, for example,
            ' best_fatturaproforma instead of failing. The title alone is upper-cased when found.
            If (Language.ContainsKey("best_fatturaproforma")) Then
                Text.AddContent(Language("best_fatturaproforma").ToUpper)
            Else
                Text.AddContent("best_fatturaproforma")
            End If

            Row = Table.AddRow()
            Cel = Row.AddCell()
            Cel.Width = New Siberix.Report.RelativeWidth(15)
            Cel.Paddings.Vertical = 3
            Cel.Paddings.Horizontal = 3
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazioneDettaglio
            ' Causale "RI1" prints a single space in place of both the causale label and its
            ' description; every other causale shows both.
            If (TestataFattura.Causale <> "RI1") Then

                If (Language.ContainsKey("best_causale")) Then
                    Text.AddContent(Language("best_causale"))
                Else
                    Text.AddContent("best_causale")
                End If

            Else
                Text.AddContent(" ")
            End If

            Cel = Row.AddCell()
            Cel.Width = New Siberix.Report.RelativeWidth(30)
            Cel.Paddings.Vertical = 3
            Cel.Paddings.Horizontal = 3
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDettaglio

            If (TestataFattura.Causale <> "RI1") Then

                If ((TestataFattura.Causale & "").Trim <> "") Then

                    ' The causale description is looked up first in the billing holder's language.
                    ' If that comes back blank, the code falls back to the generic DESCRIZIONE
                    ' column of an_causaliven. A blank causale prints a single space.
                    Dim DescCausale As String = (Me.FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_causaliven", TestataFattura.Causale, IntestatarioFattura.Lingua, True) & "").Trim

                    If (DescCausale <> "") Then
                        Text.AddContent(DescCausale)
                    Else
                        Text.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                    End If

                Else
                    Text.AddContent(" ")
                End If
            Else
                Text.AddContent(" ")
            End If

            Cel = Row.AddCell()
            Cel.Width = New Siberix.Report.RelativeWidth(14)
            Cel.Paddings.Vertical = 3
            Cel.Paddings.Horizontal = 3
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleIntestazioneCampo
            If (Language.ContainsKey("best_numero")) Then
                Text.AddContent(Language("best_numero"))
            Else
                Text.AddContent("best_numero")
            End If

            Cel = Row.AddCell()
            Cel.Width = New Siberix.Report.RelativeWidth(15)
            Cel.Paddings.Vertical = 3
            Cel.Paddings.Horizontal = 3
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazione

            ' A positive revision number is appended after a slash, so invoice 15 at revision 2
            ' prints as "15/2"; revision 0 prints just "15".
            If (TestataFattura.Revisione > 0) Then
                Text.AddContent(TestataFattura.NumeroFattura & "/" & TestataFattura.Revisione)
            Else
                Text.AddContent(TestataFattura.NumeroFattura)
            End If

            Cel = Row.AddCell()
            Cel.Width = New Siberix.Report.RelativeWidth(5)
            Cel.Paddings.Vertical = 3
            Cel.Paddings.Horizontal = 3
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleIntestazioneCampo
            If (Language.ContainsKey("best_del")) Then
                Text.AddContent(Language("best_del"))
            Else
                Text.AddContent("best_del")
            End If

            Cel = Row.AddCell()
            Cel.Width = New Siberix.Report.RelativeWidth(15)
            Cel.Paddings.Vertical = 3
            Cel.Paddings.Horizontal = 3
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleIntestazione
            ' DataFattura must be an eight-digit yyyyMMdd string; it is reprinted as dd/MM/yyyy.
            ' Any other format makes ParseExact throw, which ends the header block at this cell.
            Text.AddContent(DateTime.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

            Row = Table.AddRow()
            Cel = Row.AddCell()
            Cel.Paddings.Vertical = 3
            Cel.Width = New Siberix.Report.RelativeWidth(45)
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazione
            ' Underline is turned on for the delivery caption only and turned off again once its
            ' content is added; the billing caption has no underline.
            Text.Style.Font.Underline = True
            If (Language.ContainsKey("best_indirizzoconsegna")) Then
                Text.AddContent(Language("best_indirizzoconsegna").ToUpper)
            Else
                Text.AddContent("best_indirizzoconsegna")
            End If

            Text.Style.Font.Underline = False

            Cel = Row.AddCell()
            Cel.Paddings.Vertical = 3
            Cel.Width = New Siberix.Report.RelativeWidth(10)
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazione
            Text.AddContent(" ")

            Cel = Row.AddCell()
            Cel.Paddings.Vertical = 3
            Cel.Width = New Siberix.Report.RelativeWidth(45)
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazione
            If (Language.ContainsKey("best_fatturarea")) Then
                Text.AddContent(Language("best_fatturarea").ToUpper)
            Else
                Text.AddContent("best_fatturarea")
            End If

            Row = Table.AddRow()
            Cel = Row.AddCell()
            Cel.Paddings.Vertical = 3
            Cel.Width = New Siberix.Report.RelativeWidth(45)
            ' The left bordered box shows the delivery address, chosen from three sources in the
            ' branch below.
            Cel.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Dim TableIndirizzoDestinazione As ITable = Cel.AddTable
            Dim RowIndirizzoDestinazione As IRow = TableIndirizzoDestinazione.AddRow
            Dim CellIndirizzoDestinazione As ICell = RowIndirizzoDestinazione.AddCell
            CellIndirizzoDestinazione.Paddings.Vertical = 2
            CellIndirizzoDestinazione.Paddings.Horizontal = 3
            CellIndirizzoDestinazione.Width = New Siberix.Report.RelativeWidth(100)
            Text = CellIndirizzoDestinazione.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazioneCampo

            ' First choice is an explicit alternative address, used when IndirizzoAlternativo is
            ' non-blank and parses to a non-zero integer. A non-numeric value makes Integer.Parse
            ' throw, which ends the header block.
            If ((TestataFattura.IndirizzoAlternativo & "").Trim <> "" AndAlso Integer.Parse(TestataFattura.IndirizzoAlternativo) <> 0) Then

                'Indirizzo Alternativo

                Dim Indirizzo As FunzioniElementi.AnagraficaIndirizzo = Me.FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CInt(TestataFattura.IndirizzoAlternativo))
                Dim IndirizzoDestinazione As String = ""

                If ((Indirizzo.Descrizione & "").Trim <> "") Then
                    ' The address's own description heads the block; when it is blank, the billing
                    ' holder's company name is used instead.
                    IndirizzoDestinazione = IndirizzoDestinazione & Indirizzo.Descrizione
                Else
                    IndirizzoDestinazione = IndirizzoDestinazione & IntestatarioFattura.RagioneSociale
                End If

                ' The block is built as: heading line; street and house number; postcode and
                ' locality, with the province in parentheses when present; then the nation
                ' description looked up in an_nazioni.
                IndirizzoDestinazione = IndirizzoDestinazione & Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico

                IndirizzoDestinazione = IndirizzoDestinazione & Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita

                If ((Indirizzo.Provincia & "").Trim <> "") Then
                    IndirizzoDestinazione = IndirizzoDestinazione & " (" & Indirizzo.Provincia & ") "
                End If

                IndirizzoDestinazione = IndirizzoDestinazione & " " & Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                Text.AddContent(IndirizzoDestinazione)


            ElseIf (IntestatarioFattura.Indirizzi.Count > 0) Then

                ' Second choice is the first address of the billing-seat holder. Its layout
                ' differs from the branch above: the province follows without parentheses, no
                ' nation is shown, and an attention line and a phone line are added.
                Dim Indirizzo As FunzioniElementi.AnagraficaIndirizzo = IntestatarioFattura.Indirizzi.Item(0)
                Dim IndirizzoDestinazione As String = ""

                If ((Indirizzo.Descrizione & "").Trim <> "") Then
                    IndirizzoDestinazione = IndirizzoDestinazione & Indirizzo.Descrizione
                Else
                    IndirizzoDestinazione = IndirizzoDestinazione & IntestatarioFattura.RagioneSociale
                End If

                IndirizzoDestinazione = IndirizzoDestinazione & Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico

                IndirizzoDestinazione = IndirizzoDestinazione & Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia

                ' The "c.a.: " attention prefix is always written in this branch, even when no
                ' contact name follows it.
                IndirizzoDestinazione = IndirizzoDestinazione & Environment.NewLine & "c.a.: "

                If ((CStr(TestataFattura.ContattoRiFSpedizione) & "").Trim <> "") Then

                    ' The shipping contact is fetched at its legal seat. Its company name is
                    ' appended only when the returned record has a Codice, so an unknown contact
                    ' leaves the "c.a.: " line bare.
                    Dim Contatto As PWKernel.FunzioniElementi.AnagraficaElementi = Me.FunzioniElementi.PrelevaAnagraficaElementi(DBData, CStr(TestataFattura.ContattoRiFSpedizione), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SedeLegale, False, False, False, False, False)

                    If (Not Contatto.Codice Is Nothing) Then
                        IndirizzoDestinazione = IndirizzoDestinazione & Contatto.RagioneSociale
                    End If

                End If

                IndirizzoDestinazione = IndirizzoDestinazione & Environment.NewLine

                IndirizzoDestinazione = IndirizzoDestinazione & "Tel: " & Indirizzo.Telefono

                Text.AddContent(IndirizzoDestinazione)

            Else
                ' Last choice, with no alternative address and no addresses on record: only the
                ' company name followed by a line break.
                Dim Vuoto As String = IntestatarioFattura.RagioneSociale & System.Environment.NewLine
                Text.AddContent(Vuoto)
            End If

            Cel = Row.AddCell()
            Cel.Paddings.Vertical = 3
            Cel.Width = New Siberix.Report.RelativeWidth(10)
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazione
            Text.AddContent(" ")

            Cel = Row.AddCell()
            Cel.Paddings.Vertical = 3
            Cel.Width = New Siberix.Report.RelativeWidth(45)
            Cel.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableIndirizzoDestinazione = Cel.AddTable
            RowIndirizzoDestinazione = TableIndirizzoDestinazione.AddRow
            'Riferimenti del Cliente Che Effettua L'acquisto Dei Prodotti
            'Cliente Sempre in Sede di Fatturazione 
            Dim SedeFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi = Me.FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.SedeFatturazione, False, True, False, False, False)

            ' The right box describes ClienteFatturazione, which can be a different record from
            ' the IntestatarioOriginale used for the delivery box. If it cannot be loaded, the
            ' exception leaves the right box and everything after it unbuilt.
            If ((SedeFatturazione.Codice & "").Trim = "") Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            CellIndirizzoDestinazione = RowIndirizzoDestinazione.AddCell()
            CellIndirizzoDestinazione.Paddings.Horizontal = 3
            CellIndirizzoDestinazione.Width = New Siberix.Report.RelativeWidth(100)
            Text = CellIndirizzoDestinazione.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazioneCampo

            ' Without any address, only the company name is printed. With addresses, the first one
            ' is laid out like the alternative-address block: name, street, postcode and locality,
            ' optional province in parentheses, nation.
            If (Not SedeFatturazione.Indirizzi Is Nothing AndAlso SedeFatturazione.Indirizzi.Count > 0) Then

                Dim Indirizzo As FunzioniElementi.AnagraficaIndirizzo = SedeFatturazione.Indirizzi.Item(0)
                Dim IndirizzoDestinazione As String

                IndirizzoDestinazione = SedeFatturazione.RagioneSociale & System.Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico

                IndirizzoDestinazione = IndirizzoDestinazione & System.Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita

                If ((Indirizzo.Provincia & "").Trim <> "") Then
                    IndirizzoDestinazione = IndirizzoDestinazione & " (" & Indirizzo.Provincia & ") "
                End If

                IndirizzoDestinazione = IndirizzoDestinazione & " " & Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
                Text.AddContent(IndirizzoDestinazione)
            Else
                Text.AddContent(SedeFatturazione.RagioneSociale)
            End If

            'Partita iva
            RowIndirizzoDestinazione = TableIndirizzoDestinazione.AddRow()
            CellIndirizzoDestinazione = RowIndirizzoDestinazione.AddCell()
            CellIndirizzoDestinazione.Paddings.Horizontal = 3
            CellIndirizzoDestinazione.Width = New Siberix.Report.RelativeWidth(100)
            Text = CellIndirizzoDestinazione.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazioneCampo

            If (Language.ContainsKey("best_piva")) Then
                PIVA = Language("best_piva").ToUpper
            Else
                PIVA = "best_piva"
            End If


            ' With an empty VAT number the whole line becomes a single space, so the label
            ' disappears too. Otherwise the upper-cased label and the upper-cased number are
            ' joined with a space.
            If (SedeFatturazione.PartitaIVA <> "") Then
                PIVA = PIVA & " " & SedeFatturazione.PartitaIVA.ToUpper
            Else
                PIVA = " "
            End If

            Text.AddContent(PIVA)

            RowIndirizzoDestinazione = TableIndirizzoDestinazione.AddRow()
            CellIndirizzoDestinazione = RowIndirizzoDestinazione.AddCell()
            CellIndirizzoDestinazione.Paddings.Horizontal = 3
            CellIndirizzoDestinazione.Width = New Siberix.Report.RelativeWidth(100)
            Text = CellIndirizzoDestinazione.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazioneCampo

            ' The PIVA variable is reused for the tax-code line under the same rule: label plus
            ' upper-cased code, or a single space when the code is empty.
            If (Language.ContainsKey("best_codfiscale")) Then
                PIVA = Language("best_codfiscale").ToUpper
            Else
                PIVA = "best_codfiscale"
            End If

            If (SedeFatturazione.CodiceFiscale <> "") Then
                PIVA = PIVA & " " & SedeFatturazione.CodiceFiscale.ToUpper
            Else
                PIVA = " "
            End If

            Text.AddContent(PIVA)

            Row = Table.AddRow()
            Cel = Row.AddCell()
            Cel.Width = New Siberix.Report.RelativeWidth(9)
            Cel.Paddings.Vertical = 3
            Cel.Paddings.Horizontal = 3
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazioneDettaglio

            If (Language.ContainsKey("best_pagamento")) Then
                Text.AddContent(Language("best_pagamento"))
            Else
                Text.AddContent("best_pagamento")
            End If

            Cel = Row.AddCell()
            Cel.Width = New Siberix.Report.RelativeWidth(92)
            Cel.Paddings.Vertical = 3
            Cel.Paddings.Horizontal = 3
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDettaglio

            ' Payment method text is taken in the billing holder's language from an_modpag, then
            ' from the generic DESCRIZIONE column, and is a single space when no method is set.
            If ((TestataFattura.ModalitaPagamento & "").Trim <> "") Then

                'modalita dei pagamenti

                Dim DescModPag As String = (Me.FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modpag", TestataFattura.ModalitaPagamento, IntestatarioFattura.Lingua, True) & "").Trim

                If (DescModPag <> "") Then
                    Text.AddContent(DescModPag)
                Else
                    Text.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If

            Else
                Text.AddContent(" ")
            End If

            Row = Table.AddRow()
            Cel = Row.AddCell()
            Cel.Width = New Siberix.Report.RelativeWidth(14)
            Cel.Paddings.Vertical = 3
            Cel.Paddings.Horizontal = 3
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazioneDettaglio
            If (Language.ContainsKey("best_bancaappoggio")) Then
                Text.AddContent(Language("best_bancaappoggio"))
            Else
                Text.AddContent("best_bancaappoggio")
            End If

            ' The three bank fields start empty so the BIC, IBAN and bank-name cells stay blank
            ' when no bank is set or the lookup finds nothing.
            Dim CodBIC As String = ""
            Dim IBAN As String = ""
            Dim NomeBanca As String = ""

            If TestataFattura.BancaAppoggio <> "" Then

                ' The company's support bank is read from the system database, not the company
                ' one. Its fields are used only when the returned CodiceBanca is not blank.
                Dim Banca As PWKernel.FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(DBSys, TestataFattura.BancaAppoggio, True)

                If Banca.CodiceBanca.Trim <> "" Then
                    CodBIC = Banca.Bic
                    IBAN = Banca.Iban
                    NomeBanca = Banca.Descrizione
                End If

            End If

            Cel = Row.AddCell()
            Cel.Paddings.Vertical = 2
            Cel.Paddings.Horizontal = 3
            Cel.Width = New Siberix.Report.RelativeWidth(29)
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDettaglio
            ' Empty values add no content, unlike the labels, which always print something.
            If NomeBanca <> "" Then
                Text.AddContent(NomeBanca)
            End If

            Cel = Row.AddCell()
            Cel.Paddings.Vertical = 2
            Cel.Paddings.Horizontal = 3
            Cel.Width = New Siberix.Report.RelativeWidth(7)
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazioneDettaglio
            If (Language.ContainsKey("best_iban")) Then
                Text.AddContent(Language("best_iban"))
            Else
                Text.AddContent("best_iban")
            End If

            Cel = Row.AddCell()
            Cel.Paddings.Vertical = 2
            Cel.Paddings.Horizontal = 3
            Cel.Width = New Siberix.Report.RelativeWidth(29)
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDettaglio
            If IBAN <> "" Then
                Text.AddContent(IBAN.ToUpper)
            End If

            Cel = Row.AddCell()
            Cel.Paddings.Vertical = 2
            Cel.Paddings.Horizontal = 3
            Cel.Width = New Siberix.Report.RelativeWidth(5)
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleIntestazioneDettaglio
            If (Language.ContainsKey("best_bic")) Then
                Text.AddContent(Language("best_bic"))
            Else
                Text.AddContent("best_bic")
            End If

            Cel = Row.AddCell()
            Cel.Paddings.Vertical = 2
            Cel.Paddings.Horizontal = 3
            Cel.Width = New Siberix.Report.RelativeWidth(20)
            Text = Cel.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDettaglio
            If CodBIC <> "" Then
                Text.AddContent(CodBIC.ToUpper)
            End If

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a second nested table for the lines. It draws the repeating column header, the data
    ''' rows and notes, sets the table divider, and finally adds a full-width row containing a
    ''' stretcher with clearance 140.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoImponibili As System.Collections.Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            Dim Row As IRow = TablePrincipale.AddRow
            Dim Cel As ICell = Row.AddCell

            Dim Table As ITable = Cel.AddTable

            ' Spacing of 3 applies to this table only; the header block above uses zero spacing.
            Table.Spacings.Vertical = 3

            ' The column header must be set before the data rows so the header cell belongs to
            ' this table's header. The divider is configured after the rows because it is a
            ' property of the table, not a row.
            PDF_Body_Dati_RigheDoc_Header(Table, TestataFattura)

            PDF_Body_DatiDoc_RigheDoc_Dati(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)
            PDF_Body_DatiDoc_Divider(DBData, Table)
            Dim row2 As IRow = Table.AddRow()
            Dim cell2 As ICell = row2.AddCell()
            cell2.Width = New Siberix.Report.RelativeWidth(100)
            Dim gruppo As Siberix.Report.IGroup = cell2.AddGroup
            Dim stretchet As Siberix.Report.IStretcher = gruppo.AddStretcher
            stretchet.Clearance = 140

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Defines the repeating column header for the line table: code, description, unit of measure,
    ''' quantity, price, discounts, amount and VAT code. This matches the order of cells each data
    ''' row adds. All captions come from Language at 7pt.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma)

        Try

            Dim StileIntestazioneReparto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim Header As IHeader = TablePrincipale.Header
            Header.Repeat = True
            Dim Cel As ICell = Header.AddCell()


            'Body Dati Righe Documento
            Dim TableDettaglio As Siberix.Report.Table.ITable = Cel.AddTable
            TableDettaglio.Spacings.All = 0
            Dim Row As Siberix.Report.Table.IRow = TableDettaglio.AddRow

            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            Dim Text As Siberix.Report.Text.IText

            ' Top and bottom borders go on every header cell, the left border only on the first
            ' and the right border only on the last, so the captions form one outlined band of
            ' fixed height 25.
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Height = New Siberix.Report.FixedHeight(25)
            Cell.Paddings.Vertical = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneReparto

            If (Language.ContainsKey("best_codarticolo")) Then
                Text.AddContent(Language("best_codarticolo"))
            Else
                Text.AddContent("best_codarticolo")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(35)
            Cell.Height = New Siberix.Report.FixedHeight(25)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneReparto
            If (Language.ContainsKey("best_descrizione")) Then
                Text.AddContent(Language("best_descrizione"))
            Else
                Text.AddContent("best_descrizione")
            End If

            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Height = New Siberix.Report.FixedHeight(25)
            Cell.Paddings.Vertical = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioneReparto
            If (Language.ContainsKey("best_um")) Then
                Text.AddContent(Language("best_um"))
            Else
                Text.AddContent("best_um")
            End If

            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Height = New Siberix.Report.FixedHeight(25)
            Cell.Paddings.Vertical = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioneReparto
            If (Language.ContainsKey("best_qta")) Then
                Text.AddContent(Language("best_qta"))
            Else
                Text.AddContent("best_qta")
            End If

            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Height = New Siberix.Report.FixedHeight(25)
            Cell.Paddings.Vertical = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioneReparto
            Dim DescPrezzo As String = ""
            If (Language.ContainsKey("best_prezzo")) Then
                DescPrezzo = Language("best_prezzo")
            Else
                DescPrezzo = "best_prezzo"
            End If
            ' When the invoice has a currency, the price caption is followed by two spaces and the
            ' currency symbol. The symbol is found by matching CODICEVALUTA in an_Nazioni through
            ' the global database connection string.
            If TestataFattura.Valuta <> "" Then
                DescPrezzo = DescPrezzo & "  " & Utility.GetCodeValue(Login.DBGlobalString, "an_Nazioni", TestataFattura.Valuta, "CODICEVALUTA", "SIMBOLOVALUTA", False, Nothing, "")
            End If
            Text.AddContent(DescPrezzo)

            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(19)
            Cell.Height = New Siberix.Report.FixedHeight(25)
            Cell.Paddings.Vertical = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioneReparto
            If (Language.ContainsKey("best_sconti")) Then
                Text.AddContent(Language("best_sconti"))
            Else
                Text.AddContent("best_sconti")
            End If

            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Height = New Siberix.Report.FixedHeight(25)
            Cell.Paddings.Vertical = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioneReparto
            If (Language.ContainsKey("best_importo")) Then
                Text.AddContent(Language("best_importo"))
            Else
                Text.AddContent("best_importo")
            End If

            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Height = New Siberix.Report.FixedHeight(25)
            Cell.Paddings.Vertical = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioneReparto
            If (Language.ContainsKey("best_codiva")) Then
                Text.AddContent(Language("best_codiva"))
            Else
                Text.AddContent("best_codiva")
            End If

            Header.Repeat = True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Writes the document body in this order: header notes, one block per invoice line with
    ''' optional order and reference headings, footer notes, then deposit lines. While doing so it
    ''' adds each priced, non-discount line's rounded total to ElencoImponibili under its VAT code.
    ''' An exception stops the loop wherever it happens; the totals gathered so far are still read
    ''' by the footer.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoImponibili As System.Collections.Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            Dim StyleDettagliRiga As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StyleDettagliNomeRiga As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleSconto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            StyleSconto.Font.Bold = True
            Dim StyleRettaRiferimenti As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9), Siberix.Graphics.Brushes.Black)
            ' Used only to load the sales-order header whenever the lines move to a different
            ' order key.
            Dim GestioneOV As New PWKernel.FunzioniOrdiniVendita(Login)

            'Stampa Prima le Note Testata

            Dim RowData As Siberix.Report.Table.IRow
            Dim CellData As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText
            ' Notes are fetched once as separate plain-text notes and scanned twice: before the
            ' lines for TESTATA notes and after them for FONDO notes.
            Dim Note As System.Collections.ArrayList = Me.FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.OnlyText, PWKernel.FunzioniCommenti.NoteDaRecuperare.NoteDivise)

            For Each NotaTmp As PWKernel.FunzioniCommenti.Nota In Note

                ' A note prints only when its POSIZIONE field is exactly TESTATA after trimming
                ' and its FATTURA flag reads "true", compared trimmed and case-insensitively.
                If CStr(NotaTmp.CampiCodice.Item("POSIZIONE") & "").Trim = "TESTATA" Then
                    If (CStr(NotaTmp.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true") Then

                        RowData = Table.AddRow

                        CellData = RowData.AddCell()
                        CellData.Width = New Siberix.Report.RelativeWidth(100)
                        CellData.Paddings.Vertical = 3
                        CellData.Paddings.Horizontal = 3
                        CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = CellData.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StyleDettagliRiga
                        Text.AddContent(NotaTmp.Nota)

                    End If
                End If

            Next


            Dim DescrizioneRiga As String = "" 'Descrizione visualizzata sulla riga documento
            Dim TotaleRiga As Decimal = 0 'Indica il totale riga al netto dello sconto incondizionato
            Dim TotaleRigaNetto As Decimal = 0 'Indica il totale riga al netto dello sconto incondizionato
            Dim Star As String = ""
            Dim Iva As String = ""
            ' State carried from line to line: the last order key seen, plus the last reference
            ' text and date. These decide when a new order heading or reference line is printed.
            Dim OrdinePrecedente As String = ""
            Dim RiferimentiPrecedenti As String = ""
            Dim DataRiferimentiPrecedenti As Integer = 0

            Dim ListaRighe As ArrayList = Me.FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.OnlyText, "")

            For Each RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma In ListaRighe

                ' Reset for every line. It becomes True only when this line's references were
                ' already written into the order heading, which suppresses the separate reference
                ' row below.
                Dim Divido As Boolean = False

                ' A heading is printed each time the order key differs from the previous line's
                ' key. For lines with orders 5, 5, 7, 0, 7, headings appear before the first 5,
                ' before the first 7 and before the last 7. The line with key 0 prints none but
                ' still resets the remembered key to "0".
                If (OrdinePrecedente <> RigaFattura.ChiaveOrdine.ToString) Then
                    Dim TestoRiferimentoOrdine As String = ""
                    OrdinePrecedente = RigaFattura.ChiaveOrdine.ToString()
                    Dim Testata As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = Nothing
                    ' Key 0 means the line has no sales order; only positive keys load an order
                    ' header and print a heading.
                    If (CDbl(OrdinePrecedente) > 0) Then

                        Testata = GestioneOV.RecuperaTestataOrdineVendita(DBData, CInt(OrdinePrecedente))

                        ' An order key with no header throws and ends the whole line loop, so
                        ' later lines, footer notes and deposits are not drawn. Taxable amounts
                        ' already added stay in ElencoImponibili.
                        If (Testata.Chiave <= 0) Then

                            Throw New Exception("er_RecuperaTestataOrdineVendita_" & OrdinePrecedente)

                        End If

                        RowData = Table.AddRow
                        CellData = RowData.AddCell()
                        CellData.Width = New Siberix.Report.RelativeWidth(100)
                        CellData.Paddings.Vertical = 3
                        CellData.Paddings.Horizontal = 3
                        CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = CellData.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StyleSconto

                        ' The heading reads: order label, number, "del" and the order date as
                        ' dd/MM/yyyy. The date part appears only when Utility.IsDate accepts it;
                        ' the label is prefixed with one space when found.
                        If (Language.ContainsKey("best_nsconferma")) Then
                            TestoRiferimentoOrdine = (" " & (Language.Item("best_nsconferma")))
                        Else
                            TestoRiferimentoOrdine = "best_nsconferma"
                        End If
                        TestoRiferimentoOrdine = TestoRiferimentoOrdine & ": "
                        TestoRiferimentoOrdine = TestoRiferimentoOrdine & Testata.NumeroOrdine
                        TestoRiferimentoOrdine = TestoRiferimentoOrdine & " "

                        If (Utility.IsDate(Testata.DataOrdine)) Then
                            If (Language.ContainsKey("best_del")) Then
                                TestoRiferimentoOrdine = TestoRiferimentoOrdine & (Language.Item("best_del"))
                            Else
                                TestoRiferimentoOrdine = TestoRiferimentoOrdine & "best_del"
                            End If
                            TestoRiferimentoOrdine = TestoRiferimentoOrdine & " " & DateTime.ParseExact(Testata.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

                            ' References are added to the heading only when they differ from the
                            ' last ones shown. When text is added, it is remembered as the new
                            ' previous value, and Divido is set so the same references are not
                            ' printed again as a separate row.
                            If Not ((RigaFattura.Riferimenti & "").Trim = "" OrElse RigaFattura.Riferimenti = RiferimentiPrecedenti) _
                               OrElse (Not (RigaFattura.DataRiferimenti = Nothing) _
                                       AndAlso RigaFattura.DataRiferimenti <> DataRiferimentiPrecedenti _
                                       AndAlso Not Divido) Then

                                RiferimentiPrecedenti = RigaFattura.Riferimenti
                                DataRiferimentiPrecedenti = RigaFattura.DataRiferimenti
                                If (Language.ContainsKey("best_riferimenti")) Then
                                    TestoRiferimentoOrdine = TestoRiferimentoOrdine & "  " & Language.Item("best_riferimenti")
                                Else
                                    TestoRiferimentoOrdine = TestoRiferimentoOrdine & "best_riferimenti"
                                End If
                                TestoRiferimentoOrdine = TestoRiferimentoOrdine & ": "
                                If (RiferimentiPrecedenti & "").Trim <> "" Then

                                    TestoRiferimentoOrdine = TestoRiferimentoOrdine & RiferimentiPrecedenti
                                    TestoRiferimentoOrdine = TestoRiferimentoOrdine & " "
                                    If (Utility.IsDate(DataRiferimentiPrecedenti)) Then
                                        If (Language.ContainsKey("best_del")) Then
                                            TestoRiferimentoOrdine = TestoRiferimentoOrdine & (Language.Item("best_del"))
                                        Else
                                            TestoRiferimentoOrdine = TestoRiferimentoOrdine & ("best_del")
                                        End If

                                        TestoRiferimentoOrdine = TestoRiferimentoOrdine & " " & DateTime.ParseExact(DataRiferimentiPrecedenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                                    End If
                                    Divido = True
                                End If
                            End If

                        End If

                        Text.AddContent(TestoRiferimentoOrdine)

                    End If

                End If

                'riferimento di riga documento
                If Not ((RigaFattura.Riferimenti & "").Trim = "" OrElse RigaFattura.Riferimenti = RiferimentiPrecedenti) _
                   OrElse (Not (RigaFattura.DataRiferimenti = Nothing) _
                           AndAlso RigaFattura.DataRiferimenti <> DataRiferimentiPrecedenti _
                           AndAlso Not Divido) Then
                    ' A reference row is printed when the line has non-blank references that
                    ' differ from the previous ones, or when it has a set reference date that
                    ' differs and was not already placed in the order heading. For example, two
                    ' lines in a row both with reference ABC print one reference row only.
                    PDF_DatiDoc_RigheDoc_Dati_Riferimenti(Table, RigaFattura)
                End If
                ' Updated for every line, printed or not, so the comparison always refers to the
                ' line just before.
                RiferimentiPrecedenti = RigaFattura.Riferimenti
                DataRiferimentiPrecedenti = RigaFattura.DataRiferimenti

                ' quindi , posso scrivere codreferenza -descrizione - um -qta -prezzo - sconto - importo

                'Recupero La Descrizione Del Prodotto
                Dim Referenza As PWKernel.FunzioniFattureProforma.ReferenzaRiga = Me.FunzioniFattureProforma.RecuperaReferenzaRigaProforma(DBData, RigaFattura.Chiave)
                ' The reference code is fetched per line key before the description is chosen; it
                ' is only used for the code cell of product and periodic-delivery lines.
                DescrizioneRiga = ""

                ' Product lines take the first language description whose language matches the
                ' holder's language, compared case-insensitively, and whose type is DescInterna or
                ' Descrizione. All other line types use the line's own description.
                Select Case RigaFattura.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto 'Prodotto
                        'Recupera Descrizione Prodotto
                        Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = Me.FunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, True, True)

                        If Not Prodotto.DescrizioniInLingua Is Nothing AndAlso Prodotto.DescrizioniInLingua.Count > 0 Then
                            For Each DescrizioneProdotto As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
                                If (DescrizioneProdotto.Lingua).ToLower = (Intestatario.Lingua).ToLower _
                                    AndAlso (DescrizioneProdotto.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DescInterna _
                                             OrElse DescrizioneProdotto.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Descrizione) Then
                                    DescrizioneRiga = DescrizioneProdotto.Valore
                                    Exit For
                                End If
                            Next
                        End If
                    Case Else
                        DescrizioneRiga = RigaFattura.DescrizioneProdotto
                End Select



                'Se Non è presente la descrizione lingua uso quella nominale
                If (DescrizioneRiga & "").Trim = "" Then
                    ' A blank result, such as a product with no matching language entry, falls
                    ' back to the line's stored description.
                    DescrizioneRiga = RigaFattura.DescrizioneProdotto
                End If

                ' Each data row adds eight cells in header order, each with a dotted light-gray
                ' bottom border. Cells whose value is skipped stay empty rather than being left
                ' out, which keeps the columns aligned.
                RowData = Table.AddRow

                CellData = RowData.AddCell
                CellData.Width = New Siberix.Report.RelativeWidth(15)
                CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = CellData.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDettagliNomeRiga

                Select Case RigaFattura.TipoRiga

                    ' Product and periodic-delivery lines show the product code. When the line's
                    ' reference code differs from the product code after trimming, it is added on
                    ' a second line in parentheses, for example P100 then (C-77).
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ConsegnaComPeriodica 'Prodotto

                        Star = RigaFattura.Prodotto


                        If (Referenza.CodiceReferenza & "").Trim <> "" Then

                            If (Referenza.CodiceReferenza.Trim <> RigaFattura.Prodotto.Trim) Then

                                Star = Star & Environment.NewLine & "(" & Referenza.CodiceReferenza & ")"

                            End If

                        End If

                        Text.AddContent(Star)

                    ' Descriptive, discount and daily-movement lines show a single space in the
                    ' code cell; any other line type adds an empty text.
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSconto 'txt libera
                        Text.AddContent(" ")
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.FoglioMovimentoDiario 'frase 
                        Text.AddContent(" ")
                End Select

                CellData = RowData.AddCell()
                CellData.Width = New Siberix.Report.RelativeWidth(32)
                CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = CellData.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDettagliRiga
                Text.AddContent(DescrizioneRiga)


                'UNita Di Misura
                CellData = RowData.AddCell()
                CellData.Width = New Siberix.Report.RelativeWidth(5)
                CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = CellData.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = StyleDettagliRiga
                ' Discount lines leave the unit of measure empty.
                If (RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSconto) Then
                    Text.AddContent(RigaFattura.UnitaMisura)

                End If

                'Quantita
                CellData = RowData.AddCell()
                CellData.Width = New Siberix.Report.RelativeWidth(10)
                CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' Quantity appears only when it is positive and the line is a product,
                ' daily-movement or discount line. Otherwise no text is added to the cell at all.
                If (RigaFattura.Quantita > 0) Then
                    If (RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.FoglioMovimentoDiario _
                        OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSconto) Then
                        Text = CellData.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Text.Style = StyleDettagliRiga
                        Text.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))
                    End If
                End If

                'Prezzo
                CellData = RowData.AddCell()
                CellData.Width = New Siberix.Report.RelativeWidth(10)
                CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = CellData.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleDettagliRiga
                ' A zero price leaves the price cell empty instead of printing 0.00.
                If (RigaFattura.Prezzo <> 0) Then
                    Text.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
                End If

                'Sconti
                CellData = RowData.AddCell()
                CellData.Width = New Siberix.Report.RelativeWidth(17)
                CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = CellData.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleDettagliRiga

                Dim DescSconti As String = ""

                ' Non-zero discounts are joined with "+", each formatted with
                ' NumeroDecimaliSconti. Discounts 10 and 5 with two decimals give "10.00%+5.00%".
                ' If only the second is set, the text begins with the plus sign: "+5.00%".
                If (RigaFattura.Sconto1 <> 0) Then
                    DescSconti = DescSconti & RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
                End If
                If (RigaFattura.Sconto2 <> 0) Then
                    DescSconti = DescSconti & "+" & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
                End If
                If (RigaFattura.Sconto3 <> 0) Then
                    DescSconti = DescSconti & "+" & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
                End If

                Text.AddContent(DescSconti)

                CellData = RowData.AddCell()
                CellData.Width = New Siberix.Report.RelativeWidth(10)
                CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = CellData.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleDettagliRiga
                ' The amount cell stays empty for discount lines and for lines with a zero price.
                ' Gift lines show the omaggio label instead of a number, falling back to the raw
                ' key when the label is missing.
                If (RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSconto) Then
                    If (RigaFattura.Prezzo <> 0) Then 'CalcolaRigaProforma() gia storna lo sconto sul totale valore, totale importo
                        If (RigaFattura.Omaggio = True) Then

                            TotaleRigaNetto = 0
                            If (Language.ContainsKey("omaggio")) Then
                                Star = Language.Item("omaggio")
                            Else
                                Star = "omaggio"
                            End If

                            Text.AddContent(Star)

                        Else

                            TotaleRigaNetto = (RigaFattura.VaTot)
                            ' Math.Round with no mode rounds halves to even, so a VaTot of 10.125
                            ' shows as 10.12 before formatting with NumeroDecimaliValori.
                            Text.AddContent((Math.Round(TotaleRigaNetto, 2)).ToString("N" & NumeroDecimaliValori))
                        End If
                    End If
                End If

                CellData = RowData.AddCell()
                CellData.Width = New Siberix.Report.RelativeWidth(5)
                CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = CellData.AddText()
                Dim CodIva As String = ""
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = StyleDettagliRiga
                ' The VAT cell shows the ESENZIONE value of the line's code from an_assogiva; when
                ' that is blank, or the line has no code, the raw code is shown.
                If (RigaFattura.CodiceIva & "").Trim <> "" Then
                    CodIva = (Me.Utility.GetCodeValue(DBData, "an_assogiva", RigaFattura.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1))
                End If

                If (CodIva & "").ToString.Trim <> "" Then
                    Text.AddContent(CodIva)
                Else
                    Text.AddContent(RigaFattura.CodiceIva)
                End If
                ' The value added to the taxable totals rounds halves away from zero, so the same
                ' 10.125 contributes 10.13 even though the amount cell may show 10.12.
                TotaleRiga = Math.Round(RigaFattura.VaTot, 2, MidpointRounding.AwayFromZero)
                If (RigaFattura.Prezzo <> 0) Then
                    If (RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSconto) Then


                        ' Lines with a non-zero price that are not discount lines add their
                        ' rounded total to the entry for their VAT code, creating the entry on
                        ' first use. Two "22" lines of 100.00 and 50.555 leave 150.56 under "22".
                        ' Gift lines are not excluded, so their VaTot enters the sum.
                        If (ElencoImponibili.ContainsKey(RigaFattura.CodiceIva)) Then

                            Dim ImportoPresente As Decimal = ElencoImponibili.Item(RigaFattura.CodiceIva)
                            ImportoPresente = ImportoPresente + TotaleRiga
                            ElencoImponibili.Item(RigaFattura.CodiceIva) = ImportoPresente

                        Else

                            Dim Imponibile As Decimal

                            Imponibile = 0
                            Imponibile = TotaleRiga

                            ElencoImponibili.Add(RigaFattura.CodiceIva, Imponibile)

                        End If
                    End If
                End If


                ' Notes of the line are printed right after its row, before the next line's
                ' headings.
                PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)

            Next

            For Each NotaTmp As PWKernel.FunzioniCommenti.Nota In Note

                ' Same filter as the header notes, but for POSIZIONE FONDO, printed after all
                ' lines with more vertical padding.
                If CStr(NotaTmp.CampiCodice.Item("POSIZIONE") & "").Trim = "FONDO" Then
                    If (CStr(NotaTmp.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true") Then
                        RowData = Table.AddRow

                        CellData = RowData.AddCell()
                        CellData.Width = New Siberix.Report.RelativeWidth(100)
                        CellData.Paddings.Vertical = 8
                        CellData.Paddings.Horizontal = 3
                        CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = CellData.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StyleDettagliRiga
                        Text.AddContent(NotaTmp.Nota)

                    End If
                End If

            Next

            'Acconti

            Dim SQL As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"

            ' The deposits query uses an ODBC positional "?" parameter, so the name given to
            ' AddWithValue does not bind by name; only the parameter's position counts.
            Dim Cmd As New System.Data.Odbc.OdbcCommand(SQL, DBData)
            Cmd.Parameters.AddWithValue("CHIAVEFATTURA", TestataFattura.Chiave)

            Dim RS As New OdbcDataAdapter(Cmd)
            Dim Dt_rs As New DataTable
            RS.Fill(Dt_rs)


            For Each Riga As DataRow In Dt_rs.Rows
                RowData = Table.AddRow

                CellData = RowData.AddCell()
                CellData.Width = New Siberix.Report.RelativeWidth(100)
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = CellData.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDettagliRiga
                ' Each deposit prints a fixed Italian sentence that does not come from the
                ' dictionary, followed by its date, converted from yyyyMMdd to dd/MM/yyyy, and its
                ' value formatted with NumeroDecimaliValori. A DATA value in any other format
                ' throws and ends the method here.
                Text.AddContent("Già pagato con acconto in data " & DateTime.ParseExact(Riga.Item("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(Riga.Item("VALORE")).ToString("N" & NumeroDecimaliValori))

            Next
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the notes attached to one invoice line, each in its own full-width 7pt row, right
    ''' under that line's row.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)

        Try

            Dim StyleCausale As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)


            For Each Note As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote

                ' Only notes whose RIPORTASUFATTURA field reads "true", compared trimmed and
                ' case-insensitively, are printed.
                If CStr(Note.CampiCodice.Item("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" Then

                    Dim RowData As IRow = Table.AddRow
                    Dim CellData As ICell = RowData.AddCell()
                    CellData.Width = New Siberix.Report.RelativeWidth(100)
                    CellData.Paddings.Vertical = 3
                    CellData.Paddings.Horizontal = 3
                    CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Dim TextValue As Siberix.Report.Text.IText = CellData.AddText()
                    TextValue.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextValue.Style = StyleCausale
                    ' Note text goes through AddRichContent rather than the AddContent used for
                    ' the other text in this class.
                    TextValue.AddRichContent(Note.Nota)

                End If

            Next

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Configures the line table's divider rather than adding a row: one centered 7pt cell holding
    ''' a nested table. Inner is set to True on the divider.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_Divider(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable)

        Try

            Dim StyleCausale As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim Divider As IDivider = TablePrincipale.Divider

            Divider.Inner = True

            'Body Dati Righe Documento
            Dim Cell As ICell = Divider.AddCell
            Dim Table As ITable = Cell.AddTable
            Table.Spacings.All = 0
            Table.Paddings.All = 0
            Dim Row As IRow = Table.AddRow
            Dim Cella As ICell = Row.AddCell
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Text As Siberix.Report.Text.IText = Cella.AddText
            Text.Style = StyleCausale
            Text.Alignment = Siberix.Report.TextAlignment.Center
            ' The divider text is fifteen dashes, the best_divider label, and fifteen more dashes,
            ' separated by spaces.
            Dim Descrittiva As String = "--------------- "
            If (Language.ContainsKey("best_divider")) Then
                Descrittiva = Descrittiva & Language("best_divider")
            Else
                Descrittiva = Descrittiva & "best_divider"
            End If
            Descrittiva = Descrittiva & " ---------------"
            Text.AddContent(Descrittiva)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the block below the lines. It first turns ElencoImponibili into VAT rows and a tax
    ''' total, then prints exemption notes, the CONAI line, and a three-cell row: due dates, VAT
    ''' summary, and grand totals. The due dates and grand totals are replaced by blank cells when
    ''' the invoice key is not positive.
    ''' </summary>
    Private Sub PDF_Footer_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoImponibili As System.Collections.Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileValori As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StileValoriPiccoli As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 4), Siberix.Graphics.Brushes.Black)

            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable
            ' Horizontal spacing of 20 matches the side margins of the body table above.
            TablePrincipale.Spacings.Horizontal = 20

            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow

            Dim Testo As String = ""
            'Altre Imposte
            Dim Totaleiva As Decimal = 0
            Dim ListaIva As New ArrayList

            ' Hashtable entries come back in no fixed order, so the VAT rows and exemption notes
            ' are not guaranteed to follow the order in which the codes first appeared.
            If Not ElencoImponibili Is Nothing Then

                For Each Iva As DictionaryEntry In ElencoImponibili

                    Dim TestoEsenzione As String = ""
                    ' Two lookups per VAT code: DESCRIZIONEAGGIUNTIVA, when present, goes into the
                    ' exemption notes; DESCRIZIONE labels the VAT row as "code - description" in
                    ' both branches.
                    Dim CodEsenzione As String = (Utility.GetCodeValue(DBData, "an_assogiva", Iva.Key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & "")

                    If CodEsenzione.Trim <> "" Then

                        TestoEsenzione = Iva.Key.ToString & " - " & (Utility.GetCodeValue(DBData, "an_assogiva", Iva.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)).ToString()

                        ' A line break is added only between entries, so the notes text has no
                        ' leading or trailing break.
                        If (Testo.Trim <> "") Then
                            Testo = Testo & System.Environment.NewLine

                        End If

                        Testo = Testo & Iva.Key.ToString & " - " & CodEsenzione
                    Else
                        TestoEsenzione = Iva.Key.ToString & " - " & (Utility.GetCodeValue(DBData, "an_assogiva", Iva.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)).ToString()
                    End If

                    Dim Imponibile As Decimal = CDec(Iva.Value)
                    ' The rate is read as text from the ALIQUOTA column and converted with CDec. A
                    ' blank or non-numeric rate throws, and the footer stops before any of its
                    ' rows are added.
                    Dim Aliquota As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", Iva.Key, "CODICE", "ALIQUOTA", True, Nothing, "", -1))
                    ' Tax per code is taxable ÷ 100 × rate, rounded to two decimals with halves
                    ' away from zero. For example, 10.25 at rate 10 gives 1.025, which becomes
                    ' 1.03.
                    Dim Imposta As Decimal = Math.Round((Imponibile / 100) * Aliquota, 2, MidpointRounding.AwayFromZero)

                    ' Totaleiva is the sum of the rounded per-code taxes, not the tax on the
                    ' overall taxable amount. It feeds both the due-date calculation and the grand
                    ' total.
                    Totaleiva = Totaleiva + Imposta

                    Dim RecordIva As New DescIvaImponibileImposto
                    RecordIva.Desc = TestoEsenzione
                    RecordIva.Imponibile = Imponibile
                    RecordIva.Imposta = Imposta

                    ListaIva.Add(RecordIva)

                Next

            End If

            ' This cell is empty when no VAT code has an additional description.
            Dim Cella As Siberix.Report.Table.ICell = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(100)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim Text As Siberix.Report.Text.IText = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileValori
            Text.AddContent(Testo)

            Row = TablePrincipale.AddRow

            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(100)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileValori
            If (Language.ContainsKey("best_dicituraconai")) Then
                Text.AddContent(Language("best_dicituraconai"))
            Else
                Text.AddContent("best_dicituraconai")
            End If

            Row = TablePrincipale.AddRow
            Cella = Row.AddCell()
            ' The first cell of the third row holds the due dates: a caption row, then one
            ' date/amount row per deadline from the first source that has any.
            Cella.Width = New Siberix.Report.RelativeWidth(20)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim Table As Siberix.Report.Table.ITable = Cella.AddTable
            Dim RowTable As Siberix.Report.Table.IRow = Table.AddRow
            Dim CellTable As Siberix.Report.Table.ICell = RowTable.AddCell()
            CellTable.Paddings.Vertical = 1
            CellTable.Paddings.Horizontal = 1
            CellTable.Width = New Siberix.Report.RelativeWidth(45)
            Text = CellTable.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileValori

            If (Language.ContainsKey("best_scadenze")) Then
                Text.AddContent(Language("best_scadenze"))
            Else
                Text.AddContent("best_scadenze")
            End If

            CellTable = RowTable.AddCell()
            CellTable.Paddings.Vertical = 1
            CellTable.Paddings.Horizontal = 1
            CellTable.Width = New Siberix.Report.RelativeWidth(55)
            Text = CellTable.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileValori
            If (Language.ContainsKey("best_importo")) Then
                Text.AddContent(Language("best_importo"))
            Else
                Text.AddContent("best_importo")
            End If

            Dim Contarighetabella As Integer = 1

            ' Deadlines and totals are produced only for a real invoice key; otherwise this cell
            ' keeps just its caption row.
            If TestataFattura.Chiave > 0 Then

                'acconti 
                Dim SQL As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
                Dim CMD As New OdbcCommand(SQL, DBData)
                CMD.Parameters.AddWithValue("CHIAVEFATTURA", CStr(TestataFattura.Chiave))
                ' SUM returns DBNull when the invoice has no deposits, which is treated as zero.
                Dim oTotAcco As Object = CMD.ExecuteScalar
                Dim TotAcconti As Decimal = 0
                If Not oTotAcco Is DBNull.Value Then
                    TotAcconti = CDec(oTotAcco)
                End If

                ' Both stored lists are loaded before choosing. The pro-forma's own deadlines take
                ' precedence, then the sales scheduler's deadlines for this invoice, and only when
                ' both are empty are new ones calculated.
                Dim Scadenze As ArrayList = FunzioniScadenziari.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.Vendite)
                Dim ListaScadenze As ArrayList = Me.FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFattura.Chiave)

                Dim Scadenza As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = Nothing
                Dim ScadenzaDaScadenziario As PWKernel.FunzioniScadenziari.Scadenza = Nothing
                Dim ScadenzaDaCalcolare As PWKernel.FunzioniModalitaPagamento.Scadenza = Nothing

                If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
                    'Recupera Le Scadenze Relativamente Alla Sede Di fatturazione
                    Dim i As Integer
                    For i = 0 To ListaScadenze.Count - 1

                        RowTable = Table.AddRow
                        Scadenza = ListaScadenze.Item(i)

                        CellTable = RowTable.AddCell()
                        CellTable.Paddings.Vertical = 1
                        CellTable.Paddings.Horizontal = 1
                        CellTable.Width = New Siberix.Report.RelativeWidth(45)
                        Text = CellTable.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StileValori
                        Text.AddContent(DateTime.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                        CellTable = RowTable.AddCell()
                        CellTable.Paddings.Vertical = 1
                        CellTable.Paddings.Horizontal = 1
                        CellTable.Width = New Siberix.Report.RelativeWidth(55)
                        Text = CellTable.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Text.Style = StileValori

                        Text.Paddings.Right = 3

                        ' Negative deadline amounts are printed as their absolute value, so
                        ' -120.00 appears as 120.00.
                        If Scadenza.Importo < 0 Then
                            Text.AddContent((-Scadenza.Importo).ToString("N" & NumeroDecimaliValori))
                        Else
                            Text.AddContent((Scadenza.Importo).ToString("N" & NumeroDecimaliValori))
                        End If

                    Next

                ElseIf Not Scadenze Is Nothing AndAlso Scadenze.Count > 0 Then

                    Dim i As Integer
                    For i = 0 To Scadenze.Count - 1

                        RowTable = Table.AddRow
                        ScadenzaDaScadenziario = Scadenze.Item(i)

                        CellTable = RowTable.AddCell()
                        CellTable.Paddings.Vertical = 1
                        CellTable.Paddings.Horizontal = 1
                        CellTable.Width = New Siberix.Report.RelativeWidth(45)
                        Text = CellTable.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StileValori

                        If ScadenzaDaScadenziario.Importo < 0 Then
                            Text.AddContent(DateTime.ParseExact(ScadenzaDaScadenziario.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        Else
                            Text.AddContent(DateTime.ParseExact(ScadenzaDaScadenziario.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        End If

                        CellTable = RowTable.AddCell()
                        CellTable.Paddings.Vertical = 1
                        CellTable.Paddings.Horizontal = 1
                        CellTable.Width = New Siberix.Report.RelativeWidth(55)
                        Text = CellTable.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Text.Style = StileValori

                        Text.Paddings.Right = 3

                        If ScadenzaDaScadenziario.Importo < 0 Then
                            Text.AddContent((-ScadenzaDaScadenziario.Importo).ToString("N" & NumeroDecimaliValori))
                        Else
                            Text.AddContent((ScadenzaDaScadenziario.Importo).ToString("N" & NumeroDecimaliValori))
                        End If

                    Next

                Else
                    ' Calculated deadlines use the invoice total minus deposits as the base, with
                    ' the summed tax passed separately. A total of 1000.00 with 300.00 in deposits
                    ' is split from 700.00. The legal-seat record's financial attributes also go
                    ' in; the last two arguments are zero.
                    Scadenze = Me.FunzioniModalitaPagamento.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TotAcconti, Totaleiva, Intestatario.AttributiFinanziari, 0, 0)


                    'Recupera Scadenze Dalla Funzione Di Calcolo Scadenze
                    If Not Scadenze Is Nothing AndAlso Scadenze.Count > 0 Then

                        Dim i As Integer
                        For i = 0 To Scadenze.Count - 1

                            RowTable = Table.AddRow
                            ScadenzaDaCalcolare = Scadenze.Item(i)

                            CellTable = RowTable.AddCell()
                            CellTable.Paddings.Vertical = 1
                            CellTable.Paddings.Horizontal = 1
                            CellTable.Width = New Siberix.Report.RelativeWidth(45)
                            Text = CellTable.AddText()
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = StileValori

                            Text.AddContent(DateTime.ParseExact(ScadenzaDaCalcolare.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                            CellTable = RowTable.AddCell()
                            CellTable.Paddings.Vertical = 1
                            CellTable.Paddings.Horizontal = 1
                            CellTable.Width = New Siberix.Report.RelativeWidth(55)
                            Text = CellTable.AddText()
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                            Text.Paddings.Right = 3
                            Text.Style = StileValori

                            ' Each calculated instalment shows its rate value plus its VAT share
                            ' in a single amount.
                            Text.AddContent((ScadenzaDaCalcolare.ValoreRata + ScadenzaDaCalcolare.ValoreIva).ToString("N" & NumeroDecimaliValori))

                        Next

                    End If

                End If

            End If

            ' The VAT summary always occupies the middle cell, even when ListaIva is empty.
            Cella = Row.AddCell()
            StampaCellaIva(Cella, ListaIva)

            ' A positive key gets the totals cell. Otherwise two bordered blank cells of widths 10
            ' and 15 keep the row's outline.
            If TestataFattura.Chiave > 0 Then

                Cella = Row.AddCell()
                StampaCellaTotale(Cella, TestataFattura, Totaleiva)

            Else

                Cella = Row.AddCell()
                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Text = Cella.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleTitolo
                Text.AddContent(" ")

                Cella = Row.AddCell()
                Cella.Width = New Siberix.Report.RelativeWidth(15)
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                Text = Cella.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = StyleTitolo
                Text.AddContent(" ")

            End If


        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try

    End Sub

    Private Sub PDF_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal Riga As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)

        Try

            Dim StyleReferenza As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            StyleReferenza.Font.Bold = True
            Dim RowText As Siberix.Report.Table.IRow = Table.AddRow
            Dim CellText As Siberix.Report.Table.ICell = RowText.AddCell
            CellText.Width = New Siberix.Report.RelativeWidth(100)
            CellText.Paddings.Top = 3
            CellText.Paddings.Bottom = 3
            CellText.Paddings.Horizontal = 3
            CellText.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim Text As Siberix.Report.Text.IText = CellText.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleReferenza
            Dim TestoRiferimentoRiga As String = ""

            If (Language.ContainsKey("best_riferimenti")) Then
                TestoRiferimentoRiga = ("   " & (Language.Item("best_riferimenti")))
            Else
                TestoRiferimentoRiga = "best_riferimenti"
            End If
            TestoRiferimentoRiga = TestoRiferimentoRiga & ": "

            If (Riga.Riferimenti & "").Trim <> "" Then

                TestoRiferimentoRiga = TestoRiferimentoRiga & Riga.Riferimenti
                TestoRiferimentoRiga = TestoRiferimentoRiga & " "
                If (Utility.IsDate(Riga.DataRiferimenti)) Then
                    If (Language.ContainsKey("best_del")) Then
                        TestoRiferimentoRiga = TestoRiferimentoRiga & (Language.Item("best_del"))
                    Else
                        TestoRiferimentoRiga = TestoRiferimentoRiga & "best_del"
                    End If
                    TestoRiferimentoRiga = TestoRiferimentoRiga & " " & DateTime.ParseExact(Riga.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If

            End If

            Text.AddContent(TestoRiferimentoRiga)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Renders one invoice line and adds its total to ElencoImponibili, in the same way as the loop
    ''' in PDF_Body_DatiDoc_RigheDoc_Dati, but with 7pt fonts and a different cell order. Quantity
    ''' comes before unit of measure, the quantity cell has a black right border, and the reference
    ''' code comes from the product helper rather than the line's reference record.
    ''' </summary>
    Private Sub StampaRigaProdotto(ByVal DBData As OdbcConnection, ByVal Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma,
                                    ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma, ByRef ElencoImponibili As System.Collections.Hashtable)


        Try

            Dim StyleDettagliRiga As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim StyleDettagliNomeRiga As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)


            Dim DescrizioneRiga As String = "" 'Descrizione visualizzata sulla riga documento
            Dim TotaleRigaNetto As Decimal = 0 'Indica il totale riga al netto dello sconto incondizionato

            DescrizioneRiga = RigaFattura.DescrizioneProdotto

            Dim RowData As Siberix.Report.Table.IRow = Table.AddRow
            Dim CellData As Siberix.Report.Table.ICell = RowData.AddCell
            Dim TextPart As Siberix.Report.Text.IText = CellData.AddText()
            CellData.Width = New Siberix.Report.RelativeWidth(15)
            CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextPart = CellData.AddText()
            TextPart.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextPart.Style = StyleDettagliNomeRiga

            Dim Star As String = ""

            'Recupera La Descrizione Del Prodotto
            Dim Referenza As PWKernel.FunzioniProdotti.ReferenzaProdotto

            Select Case RigaFattura.TipoRiga

                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ConsegnaComPeriodica 'Prodotto

                    Star = RigaFattura.Prodotto

                    'Recupero la Referenza

                    Referenza = FunzioniProdotti.RecuperaReferenza(RigaFattura.Prodotto, TestataFattura.IntestatarioOriginale, TestataFattura.DataFattura)

                    ' The customer's reference code for the product on the invoice date is
                    ' appended after " / " when present, for example P100 / C-77.
                    If (Referenza.CodiceReferenzaProdotto & "").Trim <> "" Then
                        Star = Star & " / " & Referenza.CodiceReferenzaProdotto
                    End If

                    TextPart.AddContent(Star)

                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSconto 'txt libera
                    TextPart.AddContent(" ")
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.FoglioMovimentoDiario 'frase 
                    TextPart.AddContent(" ")
            End Select

            CellData = RowData.AddCell
            CellData.Width = New Siberix.Report.RelativeWidth(35)
            CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3

            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle

            'Descrizione Prodotto
            TextPart = CellData.AddText()
            TextPart.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextPart.Style = StyleDettagliRiga
            TextPart.AddContent(DescrizioneRiga)


            'Quantita
            CellData = RowData.AddCell()
            CellData.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Width = New Siberix.Report.RelativeWidth(7)
            CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle


            If (RigaFattura.Quantita > 0) Then
                If (RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.FoglioMovimentoDiario _
                    OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSconto) Then

                    TextPart = CellData.AddText()
                    TextPart.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    TextPart.Style = StyleDettagliRiga
                    TextPart.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))
                End If

            End If

            'Unita Di Misura
            CellData = RowData.AddCell()
            CellData.Width = New Siberix.Report.RelativeWidth(3)
            CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextPart = CellData.AddText()
            TextPart.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextPart.Style = StyleDettagliRiga


            If (RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSconto) Then
                TextPart.AddContent(RigaFattura.UnitaMisura)
            End If


            'Prezzo
            CellData = RowData.AddCell()
            CellData.Width = New Siberix.Report.RelativeWidth(10)
            CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3

            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextPart = CellData.AddText()
            TextPart.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextPart.Style = StyleDettagliRiga
            If (RigaFattura.Prezzo <> 0) Then
                TextPart.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
            End If
            'Sconto
            CellData = RowData.AddCell()
            CellData.Width = New Siberix.Report.RelativeWidth(15)
            CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextPart = CellData.AddText()
            TextPart.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextPart.Style = StyleDettagliRiga
            Dim DescSconti As String = ""
            If (RigaFattura.Sconto1 <> 0) Then
                DescSconti = DescSconti & RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            If (RigaFattura.Sconto2 <> 0) Then
                ' Discounts here are joined with commas, and no separator is placed in front of
                ' the first one printed. A second discount of 5 alone gives "5.00%"; 10 and 5 give
                ' "10.00%,5.00%".
                DescSconti = DescSconti & If(DescSconti = "", "", ",") & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            If (RigaFattura.Sconto3 <> 0) Then
                DescSconti = DescSconti & If(DescSconti = "", "", ",") & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
            End If

            TextPart.AddContent(DescSconti)

            'Totale Riga
            CellData = RowData.AddCell()
            CellData.Width = New Siberix.Report.RelativeWidth(10)
            CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextPart = CellData.AddText()
            TextPart.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextPart.Style = StyleDettagliRiga
            If (RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSconto) Then
                If (RigaFattura.Prezzo <> 0) Then 'CalcolaRigaProforma() gia storna lo sconto sul totale valore, totale importo
                    If (RigaFattura.Omaggio = True) Then
                        ' The omaggio label is indexed directly without a ContainsKey check. If
                        ' the key is missing, the indexer throws, and the VAT cell, the taxable
                        ' total and the line notes for this row are all skipped.
                        TextPart.AddContent(Language("omaggio"))
                    Else
                        TextPart.AddContent((System.Math.Round(RigaFattura.VaTot, 2)).ToString("N" & NumeroDecimaliValori))
                    End If

                End If
            End If

            'Codice Iva

            CellData = RowData.AddCell()
            CellData.Width = New Siberix.Report.RelativeWidth(5)
            CellData.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextPart = CellData.AddText()
            TextPart.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextPart.Style = StyleDettagliRiga
            Dim CodIva As String = ""

            If (RigaFattura.CodiceIva & "").Trim <> "" Then
                CodIva = (Me.Utility.GetCodeValue(DBData, "an_assogiva", RigaFattura.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1))
            End If

            If (CodIva & "").ToString.Trim <> "" Then
                TextPart.AddContent(CodIva)
            Else
                TextPart.AddContent(RigaFattura.CodiceIva)
            End If

            ' Unlike the displayed amount above, which uses the default half-to-even rounding,
            ' this value rounds halves away from zero before it is added to the per-code taxable
            ' totals.
            TotaleRigaNetto = Math.Round(RigaFattura.VaTot, 2, MidpointRounding.AwayFromZero)

            If (RigaFattura.Prezzo <> 0) Then
                If (RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSconto) Then
                    ' Same accumulation rule as the main line renderer: only lines with a non-zero
                    ' price that are not discount lines add to their VAT code's entry, and gift
                    ' lines are included.
                    If (ElencoImponibili.ContainsKey(RigaFattura.CodiceIva)) Then

                        Dim ImportoPresente As Decimal = ElencoImponibili.Item(RigaFattura.CodiceIva)
                        ImportoPresente = ImportoPresente + TotaleRigaNetto
                        ElencoImponibili.Item(RigaFattura.CodiceIva) = ImportoPresente

                    Else

                        Dim Imponibile As Decimal

                        Imponibile = 0
                        Imponibile = TotaleRigaNetto

                        ElencoImponibili.Add(RigaFattura.CodiceIva, Imponibile)

                    End If
                End If
            End If

            PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try


    End Sub


    ''' <summary>
    ''' Draws the VAT summary inside the given cell: a caption row, one row per VAT record, blank
    ''' filler rows, and a totals row with the summed taxable amount and tax. The spacer column of
    ''' width 5 between the two amount columns stays empty in every row.
    ''' </summary>
    Private Sub StampaCellaIva(ByRef Cell As Siberix.Report.Table.ICell, ByVal ListaIva As ArrayList)


        Try

            Dim StyleIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleDettagli As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top


            Dim TableSx As Siberix.Report.Table.ITable = Cell.AddTable
            Dim RowSX As Siberix.Report.Table.IRow = TableSx.AddRow
            Dim CellSx As Siberix.Report.Table.ICell = RowSX.AddCell
            Dim Text As Siberix.Report.Text.IText

            CellSx.Paddings.Vertical = 1
            CellSx.Paddings.Horizontal = 1
            CellSx.Width = New Siberix.Report.RelativeWidth(50)
            Text = CellSx.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleDettagli
            If (Language.ContainsKey("best_iva")) Then
                Text.AddContent(Language("best_iva"))
            Else
                Text.AddContent("best_iva")
            End If

            CellSx = RowSX.AddCell()

            CellSx.Paddings.Vertical = 1
            CellSx.Paddings.Horizontal = 1
            CellSx.Width = New Siberix.Report.RelativeWidth(25)
            Text = CellSx.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleDettagli

            If (Language.ContainsKey("best_imponibile")) Then
                Text.AddContent(Language("best_imponibile"))
            Else
                Text.AddContent("best_imponibile")
            End If

            CellSx = RowSX.AddCell()
            CellSx.Paddings.Vertical = 1
            CellSx.Paddings.Horizontal = 1
            CellSx.Width = New Siberix.Report.RelativeWidth(5)
            Text = CellSx.AddText()
            Text.Style = StyleDettagli
            Text.AddContent(" ")

            CellSx = RowSX.AddCell()

            CellSx.Paddings.Vertical = 1
            CellSx.Paddings.Horizontal = 1
            CellSx.Width = New Siberix.Report.RelativeWidth(20)
            Text = CellSx.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleDettagli

            If (Language.ContainsKey("best_imposta")) Then
                Text.AddContent(Language("best_imposta"))
            Else
                Text.AddContent("best_imposta")
            End If

            ' Counts the printed VAT rows to decide how many blank filler rows to add.
            Dim ConstatoreRighe As Integer = 0

            Dim TotaleImponibile As Decimal = 0
            Dim TotaleImposta As Decimal = 0


            For Each Record As DescIvaImponibileImposto In ListaIva

                ConstatoreRighe = ConstatoreRighe + 1

                RowSX = TableSx.AddRow
                CellSx = RowSX.AddCell()
                CellSx.Paddings.Vertical = 1
                CellSx.Paddings.Horizontal = 1
                CellSx.Width = New Siberix.Report.RelativeWidth(50)
                Text = CellSx.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDettagli
                Text.AddContent(Record.Desc)

                CellSx = RowSX.AddCell()
                CellSx.Paddings.Vertical = 1
                CellSx.Paddings.Horizontal = 1
                CellSx.Width = New Siberix.Report.RelativeWidth(25)
                Text = CellSx.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleDettagli
                Text.AddContent(Record.Imponibile.ToString("N" & NumeroDecimaliValori))
                ' The totals are added up from the rounded per-code values in ListaIva, so the tax
                ' total equals the Totaleiva figure computed by the caller.
                TotaleImponibile = TotaleImponibile + Record.Imponibile

                CellSx = RowSX.AddCell()
                CellSx.Paddings.Vertical = 1
                CellSx.Paddings.Horizontal = 1
                CellSx.Width = New Siberix.Report.RelativeWidth(5)
                Text = CellSx.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDettagli
                Text.AddContent(" ")

                CellSx = RowSX.AddCell()
                CellSx.Paddings.Vertical = 1
                CellSx.Paddings.Horizontal = 1
                CellSx.Width = New Siberix.Report.RelativeWidth(20)
                Text = CellSx.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleDettagli
                Text.AddContent(Record.Imposta.ToString("N" & NumeroDecimaliValori))
                TotaleImposta = TotaleImposta + Record.Imposta

            Next

            ' The loop runs from the record count up to 3 inclusive. With 0, 1 or 2 records the
            ' body therefore holds four rows in total; with 3 or more records no filler is added.
            If ConstatoreRighe < 3 Then

                For i As Integer = ConstatoreRighe To 3

                    RowSX = TableSx.AddRow
                    CellSx = RowSX.AddCell()
                    CellSx.Paddings.Vertical = 1
                    CellSx.Paddings.Horizontal = 1
                    CellSx.Width = New Siberix.Report.RelativeWidth(100)
                    Text = CellSx.AddText()
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StyleDettagli
                    Text.AddContent(" ")

                Next

            End If

            ' The totals row is aligned to the bottom, with a light top border above only the two
            ' amount cells.
            RowSX = TableSx.AddRow

            CellSx = RowSX.AddCell()
            CellSx.Paddings.Vertical = 1
            CellSx.Paddings.Horizontal = 1
            CellSx.Width = New Siberix.Report.RelativeWidth(50)
            CellSx.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = CellSx.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Text.Style = StyleDettagli

            If (Language.ContainsKey("best_totale")) Then
                Text.AddContent(Language("best_totale"))
            Else
                Text.AddContent("best_totale")
            End If

            CellSx = RowSX.AddCell()
            CellSx.Paddings.Vertical = 1
            CellSx.Paddings.Horizontal = 1
            CellSx.Width = New Siberix.Report.RelativeWidth(25)
            CellSx.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            CellSx.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Text = CellSx.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleDettagli
            Text.AddContent(TotaleImponibile.ToString("N" & NumeroDecimaliValori))

            CellSx = RowSX.AddCell()
            CellSx.Paddings.Vertical = 1
            CellSx.Paddings.Horizontal = 1
            CellSx.Width = New Siberix.Report.RelativeWidth(5)
            CellSx.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Text = CellSx.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDettagli
            Text.AddContent(" ")

            CellSx = RowSX.AddCell()
            CellSx.Paddings.Vertical = 1
            CellSx.Paddings.Horizontal = 1
            CellSx.Width = New Siberix.Report.RelativeWidth(20)
            CellSx.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            CellSx.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Text = CellSx.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Text.Style = StyleDettagli
            Text.AddContent(TotaleImposta.ToString("N" & NumeroDecimaliValori))

        Catch ex As Exception
            ' Errors here are logged under the fixed name "PWNET", not the login's user.
            Me.Utility.LogRecord(ex, "PWNET")
        End Try

    End Sub

    ''' <summary>
    ''' Draws the totals cell: taxable total, payment discount, net total, tax total, a blank spacer
    ''' row, then the grand total in bold. Each row has a label, the invoice's currency code and the
    ''' amount. The taxable and net rows both print TestataFattura.Totale.
    ''' </summary>
    Private Sub StampaCellaTotale(ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal TotaleImposta As Decimal)


        Try

            Dim StyleIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleDettagli As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9), Siberix.Graphics.Brushes.Black)

            Cell.Width = New Siberix.Report.RelativeWidth(35)
            Cell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim Cella As Siberix.Report.Table.ICell = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim Text As Siberix.Report.Text.IText = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDettagli
            If (Language.ContainsKey("best_totaleimponibile")) Then
                Text.AddContent(Language("best_totaleimponibile"))
            Else
                Text.AddContent("best_totaleimponibile")
            End If

            Text.AddContent(": ")


            'add euro 
            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleDettagli
            ' The raw currency code stored on the invoice is printed here, unlike the price column
            ' header, which shows the currency symbol.
            Text.AddContent(TestataFattura.Valuta)

            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleDettagli
            Text.AddContent(Decimal.Parse(CStr(TestataFattura.Totale)).ToString("N" & NumeroDecimaliValori))

            Row = Table.AddRow
            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDettagli
            If (Language.ContainsKey("best_scontototale")) Then
                Text.AddContent(Language("best_scontototale"))
            Else
                Text.AddContent("best_scontototale")
            End If

            ' A non-zero payment discount is added to the label as a whole-number percentage
            ' ("N0"), e.g. 3 shows as " 3%". The amount cell on this row is always a blank space.
            If TestataFattura.ScontoPagamento <> 0 Then
                Text.AddContent(" " & TestataFattura.ScontoPagamento.ToString("N0") & "%")
            End If
            Text.AddContent(": ")

            'SCONTO PAGAMENTO
            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleDettagli
            Text.AddContent(TestataFattura.Valuta)

            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleDettagli
            Text.AddContent(" ")

            Row = Table.AddRow

            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDettagli
            If (Language.ContainsKey("best_totalenetto")) Then
                Text.AddContent(Language("best_totalenetto"))
            Else
                Text.AddContent("best_totalenetto")
            End If
            Text.AddContent(": ")


            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleDettagli
            Text.AddContent(TestataFattura.Valuta)

            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleDettagli
            Text.AddContent((TestataFattura.Totale).ToString("N" & NumeroDecimaliValori))

            Row = Table.AddRow

            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDettagli
            If (Language.ContainsKey("best_totaleimposta")) Then
                Text.AddContent(Language("best_totaleimposta"))
            Else
                Text.AddContent("best_totaleimposta")
            End If
            Text.AddContent(": ")

            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleDettagli
            Text.AddContent(TestataFattura.Valuta)

            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleDettagli
            ' Tax total is the summed per-code tax passed in by the caller, formatted with
            ' NumeroDecimaliValori.
            Text.AddContent((Decimal.Parse(CStr(TotaleImposta))).ToString("N" & NumeroDecimaliValori))

            Row = Table.AddRow
            Cella = Row.AddCell()
            Text = Cella.AddText()
            Text.Style = StyleDettagli
            Text.AddContent(" ")

            Row = Table.AddRow
            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(50)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Text.Style = StyleIntestazione
            If (Language.ContainsKey("best_totale")) Then
                Text.AddContent(Language("best_totale"))
            Else
                Text.AddContent("best_totale")
            End If
            Text.AddContent(": ")

            'add euro 
            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleIntestazione
            Text.AddContent(TestataFattura.Valuta)

            Cella = Row.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Text.Style = StyleIntestazione
            ' Grand total is the invoice total plus the summed tax, so 1000.00 with 220.00 of tax
            ' prints 1,220.00.
            Text.AddContent((Decimal.Parse(CStr(TestataFattura.Totale + TotaleImposta))).ToString("N" & NumeroDecimaliValori))

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
        End Try


    End Sub

#End Region

End Class
