' Turns one stored sales invoice into a PDF file with the Siberix report library and returns the
' file's path in encrypted form. GeneraStampa opens the company and system ODBC connections, loads
' the invoice header and holder, and hands them to PDF. PDF picks the label dictionary, then adds
' the company heading, the body, the company footer, and finally the VAT, due-date and totals
' footer. The body prints its lines in one of two layouts, and either one fills the shared
' ElencoImponibili table with per-VAT-code taxable sums that the footer reads later. The Language
' field set in PDF and the three decimal counts set in the constructor are read by every printing
' helper, so the order constructor, PDF, body, footer must be kept.
Imports PWKernel
Imports TelnoVan

''' <summary>
''' Builds the PDF of one sales document. Each PDF_* step catches and logs its own exceptions, so a
''' failure drops only the rest of that step and the document is still published. Labels come from
''' the Language dictionary; a missing key prints the key itself.
''' </summary>
Public Class Evtebex_FatturaVendita

#Region "Costructor"

    ''' <summary>
    ''' Supplies the connection strings, company code, user name, company currency and global
    ''' database string read across this class, and is handed to every PWKernel helper built in the
    ''' constructor.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from Login. It serves logging, file naming and paths, encryption of the result,
    ''' dictionary loading, code lookups through GetCodeValue, and the IsDate checks on yyyyMMdd
    ''' integers.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Set by PDF before any helper runs. Every PDF_* helper and both footer cells read it, so they
    ''' must not be called before PDF has chosen the dictionary.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Passed unchanged to GetDictionary together with the chosen language code and "application"
    ''' each time PDF loads a dictionary.
    ''' </summary>
    Private IndirizzoDictionary As String
    ''' <summary>
    ''' Each Funzioni* helper below is created once in the constructor from the same Login and
    ''' reused by every printing step; no method in this class replaces them.
    ''' </summary>
    Private FunzioniFattureVendita As FunzioniFattureVendita
    Private FunzioniElementi As FunzioniElementi
    Private FunzioniProdotti As FunzioniProdotti
    Private FunzioniDDTVendita As FunzioniDDTVendita
    Private FunzioniModalitaPagamento As FunzioniModalitaPagamento
    Private FunzioniPegasoWeb As FunzioniPegasoWeb
    Private FunzioniScadenziari As FunzioniScadenziari
    Private FunzioniLingue As FunzioniLingue
    Private FunzioniAnagrafiche As FunzioniAnagrafiche

    ''' <summary>
    ''' Font family shared by every style this class creates, so changing it changes all text on the
    ''' document: heading, lines, footer and totals alike.
    ''' </summary>
    Private Carattere As String = "Verdana"

    ''' <summary>
    ''' Decimal count used through the "N" format for prices, line amounts, deposits, due-date
    ''' amounts, the VAT box, the currency conversion and the totals box.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    ''' <summary>
    ''' Decimal count used only for the quantity cells of both line layouts.
    ''' </summary>
    Private NumeroDecimaliQuantita As Integer
    ''' <summary>
    ''' Decimal count used only for the discount percentages on the lines; the payment discount in
    ''' the totals box prints with "N0" regardless.
    ''' </summary>
    Private NumeroDecimaliSconti As Integer

    ''' <summary>
    ''' Decimal counts for values, quantities and discounts default to 2. A blank or missing
    ''' parameter keeps the default.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal ListaParametri As Dictionary(Of String, String))

        Login = LoginValue
        ' Created after Login is assigned, since the TelnoVan constructor takes it; every later
        ' Utility call works with this login.
        Utility = New TelnoVan.TelnoVan(Login)

        ' Kept for PDF, which reads it when it loads the dictionary for the chosen language.
        IndirizzoDictionary = IndirizzoDictionaryValue

        ' All helpers share the same Login, so they read from the same company and log against the
        ' same user.
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
        FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)
        FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
        FunzioniScadenziari = New PWKernel.FunzioniScadenziari(Login)
        FunzioniLingue = New PWKernel.FunzioniLingue(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

        ' The defaults are set before the parameter checks, so any key that is absent or blank
        ' leaves its count at 2.
        NumeroDecimaliQuantita = 2
        NumeroDecimaliSconti = 2
        NumeroDecimaliValori = 2

        ' A non-numeric value makes Integer.Parse throw, so the constructor fails. The count
        ' builds the "N" format: 3 gives "N3", printing 1234.5678 as 1,234.568 in a culture using
        ' those separators.
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso ((ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "") Then NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
        ' ListaParametri itself must not be Nothing, since ContainsKey is called on it directly.
        ' Appending "" turns a Nothing value into an empty string before Trim, so a key present
        ' with a Nothing value keeps the default instead of failing.
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso ((ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "") Then NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso ((ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "") Then NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))

    End Sub

#End Region

#Region "Funzioni"

    ''' <summary>
    ''' Opens the company and system connections, builds the report and writes it to the generic
    ''' path. The connections are passed ByRef to every step but are never replaced.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer, ByVal AssociaRigheUguali As Boolean) As String

        ' Both connections are created outside the Try so the Finally block can still inspect and
        ' close them, whichever step fails.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBsys As New Odbc.OdbcConnection

        Try

            ' The company database holds the invoice, its lines and notes, holders, addresses,
            ' causali, VAT codes and deposits read by the printing steps.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The system database is read by the company heading and footer builders and by the
            ' bank lookup in the heading.
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            ' The header is loaded once here and passed by value to every step; none of them
            ' reload it.
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)

            ' A key that is zero or negative means no invoice was found. Throwing here lands in
            ' the catch below, which returns "".
            If TestataFattura.Chiave <= 0 Then
                ' The message is only a tag; the catch below hands it to LogRecord with the user
                ' name.
                Throw New Exception("er_RecuperaTestataFatturaVendita")
            End If

            ' Fetched without addresses. This copy serves the language and disclaimer choice, the
            ' footer language and the payment attributes. PDF_Body_Dati fetches the same holder
            ' again with addresses.
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunIndirizzo, False, False, False, False, False)

            ' The same invoice number and date always give the same file name and path.
            Dim FileName As String = "FTV_" & Utility.ValidateString(TestataFattura.NumeroFattura & "_" & TestataFattura.DataFattura, TelnoVan.TelnoVan.MatchType.NomeFile) & ".pdf"
            ' The folder comes from CreatePath with the generic path type and the "GENERIC" tag.
            Dim Percorso As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GenericPath, "GENERIC", "", "", 0, "")
            ' ValidateString runs a second time over the whole name, now including the "FTV_"
            ' prefix and ".pdf" suffix. No separator is added between folder and name here, so any
            ' separator must already be part of Percorso.
            Dim FullPath = Percorso & Utility.ValidateString(FileName, TelnoVan.TelnoVan.MatchType.NomeFile)
            ' The report starts empty; PDF adds exactly one section to it.
            Dim report As New Siberix.Report.Report

            PDF(DBData, DBsys, report, TestataFattura, Intestatario, AssociaRigheUguali)

            ' Publish renders everything added so far to FullPath in PDF format. An error here
            ' reaches the catch, and the method returns "".
            report.Publish(FullPath, Siberix.Report.FileFormat.PDF)

            ' Closing here leaves State at Closed, so the checks in Finally skip a second close.
            DBData.Close()
            DBsys.Close()

            ' Returns the encrypted path, or "" on failure. PDF and its helpers log and swallow
            ' their own exceptions, so a report missing sections is still published and returned
            ' as a success. Only errors outside them yield "": opening connections, the invoice
            ' lookup, building the path, Publish.
            Return Utility.CryptData(FullPath)

        Catch ex As Exception
            ' The exception is logged against the current user before the empty result is
            ' returned.
            Utility.LogRecord(ex, Login.Utente)
            ' Callers must treat "" as failure; a successful call returns the encrypted path
            ' instead.
            Return ""
        Finally
            ' State is non-zero for every state except Closed, so these lines close a connection
            ' left open when an exception skipped the closes above.
            If DBData.State Then DBData.Close()
            If DBsys.State Then DBsys.Close()
        End Try

    End Function

    ''' <summary>
    ''' Chooses the language and adds one A4 portrait section. It then adds, in this order: heading,
    ''' body, company footer, then the VAT, due-date and totals footer.
    ''' </summary>
    Public Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef DBsys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As FunzioniElementi.AnagraficaElementi, ByVal AssociaRigheUguali As Boolean)

        ' Any exception here skips the remaining steps of this method. The content already added
        ' stays in Report, and GeneraStampa still publishes it.
        Try

            ' Country 0 and 82 get the "it" dictionary; every other country gets "en". This choice
            ' drives every label on the document.
            If (Intestatario.Nazione <> 0) AndAlso (Intestatario.Nazione <> 82) Then
                ' Only Language depends on the country. The heading and footer variants depend on
                ' Login.Azienda alone.
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If

            ' All heading, body and footer content below goes into this one section.
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            ' Keys are CodiceIva strings and values are boxed Decimal sums. The line printers add
            ' to it, and PDF_Footer_Dati reads it.
            Dim ElencoImponibili As New Hashtable

            ' A separate PWKernel.Report instance builds the heading; another one is created for
            ' the footer below.
            Dim Rep As New PWKernel.Report(Login)

            ' Picks the company heading by Login.Azienda. Any code not listed falls back to the
            ' first variant. The footer switch below must list the same codes.
            Select Case Login.Azienda
                Case "BWAY"
                    Rep.Evtebex_Header_V(Section, DBsys, "", "")
                Case "BWEU"
                    Rep.EvtebexEurope_Header_V(Section, DBsys, "", "")
                Case "BWIN"
                    Rep.EvtebexInflatables_Header_V(Section, DBsys, "", "")
                Case "BWSV"
                    ' The BWSV heading variant takes only the section and the system connection,
                    ' without the two empty strings the other variants receive.
                    Rep.EvtebexService_Header_V(Section, DBsys)
                Case Else
                    Rep.Evtebex_Header_V(Section, DBsys, "", "")
            End Select

            Dim ContainerDati As Siberix.Report.IContainer
            ' ContainerDati receives the body table first and the footer table later, so their
            ' order in the section follows the order of these calls.
            ContainerDati = Section.AddContainer("ContainerDati")

            ' ElencoImponibili starts empty and is filled only while lines are printed. A failure
            ' in the body leaves it partial or empty for the footer.
            PDF_Body(DBData, DBsys, ContainerDati, TestataFattura, Intestatario, ElencoImponibili, AssociaRigheUguali)

            ' Left empty unless the test below sets it; the footer builders receive it either way.
            Dim CopiaConformeNonValida As String = ""
            ' The disclaimer goes to the footer only for country 82 and invoices dated from the
            ' cut-off on. DataFattura is a yyyyMMdd integer, so numeric order matches calendar
            ' order.
            If Intestatario.Nazione = 82 Then
                If TestataFattura.DataFattura >= 20190101 Then
                    CopiaConformeNonValida = "COPIA CONFORME NON VALIDA A FINI FISCALI"
                End If
            End If

            ' The footer builder is a new PWKernel.Report instance, independent of the one used
            ' for the heading.
            Dim RepF As New PWKernel.Report(Login)

            Select Case Login.Azienda
                Case "BWAY"
                    ' The footer gets Intestatario.Lingua, the holder's own language code, not the
                    ' it/en choice used for Language. It also gets Nothing and 0 as passed here.
                    RepF.Evtebex_Footer_V(DBsys, Section, Nothing, Intestatario.Lingua, CopiaConformeNonValida, 0)
                Case "BWEU"
                    RepF.EvtebexEurope_Footer_V(DBsys, Section, Nothing, Intestatario.Lingua, CopiaConformeNonValida, 0)
                Case "BWIN"
                    RepF.EvtebexInflatables_Footer_V(DBsys, Section, Nothing, Intestatario.Lingua, CopiaConformeNonValida, 0)
                Case "BWSV"
                    RepF.EvtebexService_Footer_V(DBsys, Section, Nothing, Intestatario.Lingua, CopiaConformeNonValida, 0)
                Case Else
                    RepF.Evtebex_Footer_V(DBsys, Section, Nothing, Intestatario.Lingua, CopiaConformeNonValida, 0)
            End Select

            ' Must run after PDF_Body. It reads the per-code taxable sums that line printing put
            ' into ElencoImponibili. It also appends its table to ContainerDati, so it lands after
            ' the lines.
            PDF_Footer_Dati(DBData, ContainerDati, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            ' The error is logged against the current user; the caller is not told that steps were
            ' skipped.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#Region "PDF Body"

    ''' <summary>
    ''' Wraps the body in a full-width table with side spacing of 20.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As FunzioniElementi.AnagraficaElementi, ByRef ElencoImponibili As Hashtable, ByVal AssociaRigheUguali As Boolean)
        ' A failure while adding the table is logged here and leaves the body empty. PDF then goes
        ' on to the footers with ElencoImponibili still empty.
        Try

            Dim Table As Siberix.Report.Table.ITable = Nothing
            ' The table is added to the container before the footer table, so the body comes first
            ' in ContainerDati.
            Table = Container.AddTable

            ' Full relative width. The spacing of 20 on the left and right matches the footer
            ' table's horizontal spacing, so body and footer line up.
            Table.Width = New Siberix.Report.RelativeWidth(100)
            Table.Spacings.Top = 20
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5

            ' Everything the body prints goes into this one table through PDF_Body_Dati.
            PDF_Body_Dati(DBData, DBSys, Table, TestataFattura, ElencoImponibili, AssociaRigheUguali)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' The holder is fetched again with the preferred payment address. A holder without a code or
    ''' an unknown causale throws, which leaves out both the heading and the lines (logged below).
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal AssociaRigheUguali As Boolean)

        ' Heading and lines share this catch only for the two lookups below; each of the two
        ' printing calls has its own catch.
        Try

            Dim Row As Siberix.Report.Table.IRow = Nothing
            Dim Cell As Siberix.Report.Table.ICell = Nothing

            ' The outer table gets a single row whose cell holds the inner table. The heading goes
            ' into that inner table's Header and the lines into its rows.
            Row = TablePrincipale.AddRow
            Cell = Row.AddCell
            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable

            ' Zero spacing lets the inner table fill the outer cell.
            Table.Spacings.All = 0

            'IntestatarioOriginale'
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaIndirizzoPrefPag, False, True, False, False, False)
            If (Intestatario.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            ' The causale decides the document title, the billing box content, the amount
            ' inversion on lines and the gift-type reference labels.
            Dim Causale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)
            If (Causale.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)
            End If

            ' The heading is built first, then the lines; both receive the same resolved holder
            ' and causale.
            PDF_Body_Dati_Intestazione(DBData, DBSys, Table, TestataFattura, Causale, Intestatario)
            PDF_Body_Dati_RigheDoc(DBData, Table, TestataFattura, ElencoImponibili, AssociaRigheUguali, Intestatario, Causale)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the document title, causale, number and date, the delivery and billing boxes, payment
    ''' terms and bank. The table header repeats on every page.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)

        ' A failure is logged and ends the heading at that point. The lines still print, since
        ' PDF_Body_Dati calls them next.
        Try

            ' Six styles: 11pt bold for the title, 8pt bold for key values, 8pt plain for labels
            ' and address text, and 7pt bold and plain for the causale, payment and bank rows.
            Dim Stile As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileIntestatario As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StileRootTitle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileRoot As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            Dim StileShowTo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.LightGray)

            Dim Row As Siberix.Report.Table.IRow = Nothing
            Dim Cell As Siberix.Report.Table.ICell = Nothing
            Dim Text As Siberix.Report.Text.IText = Nothing

            ' Reused to build both the VAT number row and the fiscal code row.
            Dim Vettore As String = ""

            'Intestazione'
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat puts the whole heading block at the top of every page the body spans.
            Header.Repeat = True
            ' The header holds a single cell; every heading row below is added to one nested table
            ' inside it.
            Cell = Header.AddCell

            Dim IntestatarioSpedizione As PWKernel.FunzioniElementi.AnagraficaElementi = Nothing
            ' Only a single code is looked up. A comma-separated list leaves
            ' IntestatarioSpedizione unresolved. A single code that is not found falls back to the
            ' invoice holder.
            If (TestataFattura.RifClieSped & "").Trim <> "" Then
                Dim Rif As String() = TestataFattura.RifClieSped.Split(",")
                If Rif.Count = 1 Then
                    ' The code in RifClieSped is looked up with the same address mode and flags as
                    ' the holder.
                    IntestatarioSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaIndirizzoPrefPag, False, True, False, False, False)
                    If (IntestatarioSpedizione.Codice & "").Trim = "" Then
                        ' After this fallback, a single-code reference always yields a party with
                        ' a Codice.
                        IntestatarioSpedizione = Intestatario
                    End If
                End If
            End If

            ' Nested heading table. Its rows are, in order: title, causale/number/date, box
            ' captions, address boxes, payment, bank.
            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable
            Row = Table.AddRow
            Cell = Row.AddCell
            ' The title row is a single full-width cell with 10 of vertical padding around the
            ' title.
            Cell.Paddings.Vertical = 10
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(100)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = Stile
            ' Title rule: causali RI1, RI1M, ER and ERM print the receipt title. EP, EP2, RP1,
            ' RP2, NP1, RN and SP print the receipt-reversal title. Any other causale prints a
            ' credit note if the causale type is NotaCredito, otherwise a pre-invoice if
            ' PreFattura is set, otherwise an invoice.
            If Not ((TestataFattura.Causale <> "RI1") AndAlso (TestataFattura.Causale <> "RI1M") AndAlso (TestataFattura.Causale <> "ER")) OrElse (TestataFattura.Causale = "ERM") Then
                ' Only translated titles are upper-cased. A missing key prints the key itself in
                ' lower case.
                If Language.ContainsKey("best_ricevutafiscale") Then
                    ' ToUpper follows the current culture's casing rules.
                    Text.AddContent(Language("best_ricevutafiscale").ToUpper)
                Else
                    Text.AddContent("best_ricevutafiscale")
                End If
            ElseIf Not ((TestataFattura.Causale <> "EP") AndAlso (TestataFattura.Causale <> "EP2") AndAlso (TestataFattura.Causale <> "RP1") AndAlso (TestataFattura.Causale <> "RP2") AndAlso (TestataFattura.Causale <> "NP1") AndAlso (TestataFattura.Causale <> "RN")) OrElse (TestataFattura.Causale = "SP") Then
                If Language.ContainsKey("best_stornoricevutafiscale") Then
                    Text.AddContent(Language("best_stornoricevutafiscale").ToUpper)
                Else
                    Text.AddContent("best_stornoricevutafiscale")
                End If
            Else
                ' The causale type is checked only for codes outside both receipt lists.
                If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaCredito Then
                    If Language.ContainsKey("best_notacredito") Then
                        Text.AddContent(Language("best_notacredito").ToUpper)
                    Else
                        Text.AddContent("best_notacredito")
                    End If
                Else
                    If TestataFattura.PreFattura Then
                        If Language.ContainsKey("best_prefattura") Then
                            Text.AddContent(Language("best_prefattura").ToUpper)
                        Else
                            Text.AddContent("best_prefattura")
                        End If
                    Else
                        If Language.ContainsKey("best_fattura") Then
                            Text.AddContent(Language("best_fattura").ToUpper)
                        Else
                            Text.AddContent("best_fattura")
                        End If
                    End If
                End If
            End If

            ' Six cells with relative widths 15, 35, 14, 10, 5 and 15: causale label, causale,
            ' number label, number, date label, date.
            Row = Table.AddRow
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRoot
            ' Labels in this row are not upper-cased; only the title and the box captions are.
            If Language.ContainsKey("best_causale") Then
                Text.AddContent(Language("best_causale"))
            Else
                Text.AddContent("best_causale")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(35)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRootTitle
            If (TestataFattura.Causale & "").Trim <> "" Then
                ' The description in the holder's language is preferred. When it is blank, the
                ' plain DESCRIZIONE of the causale is used.
                Dim s As String = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_causaliven", TestataFattura.Causale, Intestatario.Lingua, True) & "").Trim
                If s <> "" Then
                    Text.AddContent(s)
                Else
                    ' Appending "" turns a Nothing result into an empty string, which leaves the
                    ' cell blank.
                    Text.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If
            Else
                ' A blank causale code prints a single space and skips both lookups.
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(14)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileIntestazione
            If Language.ContainsKey("best_numero") Then
                Text.AddContent(Language("best_numero"))
            Else
                Text.AddContent("best_numero")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestatario
            ' A blank number leaves the cell without content; the cell itself is still added.
            If (TestataFattura.NumeroFattura & "").Trim <> "" Then
                Text.AddContent(TestataFattura.NumeroFattura)
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileIntestazione
            If Language.ContainsKey("best_del") Then
                Text.AddContent(Language("best_del"))
            Else
                Text.AddContent("best_del")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileIntestatario
            ' DataFattura must be a valid yyyyMMdd value. Otherwise ParseExact throws and the rest
            ' of the heading, from the addresses on, is not printed.
            Text.AddContent(DateTime.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

            ' Caption row over the two boxes: delivery caption 45, spacer 10 and billing caption
            ' 45, summing to 100.
            Row = Table.AddRow
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Width = New Siberix.Report.RelativeWidth(45)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestatario
            Text.Style.Font.Underline = True
            If Language.ContainsKey("best_indirizzoconsegna") Then
                Text.AddContent(Language("best_indirizzoconsegna").ToUpper)
            Else
                Text.AddContent("best_indirizzoconsegna")
            End If
            Text.Style.Font.Underline = False

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestatario
            ' The 10-wide spacer holding a single space keeps the two boxes apart; the same spacer
            ' is repeated in the address row.
            Text.AddContent(" ")

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Width = New Siberix.Report.RelativeWidth(45)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestatario
            If Language.ContainsKey("best_fatturarea") Then
                Text.AddContent(Language("best_fatturarea").ToUpper)
            Else
                Text.AddContent("best_fatturarea")
            End If

            ' Address row with the same 45/10/45 split as the caption row.
            Row = Table.AddRow
            'indirizzo consegna'
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Width = New Siberix.Report.RelativeWidth(45)
            ' A LightGray border on all sides frames the delivery box.
            Cell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' Inner one-cell table for the address text, with 2 of vertical and 3 of horizontal
            ' padding.
            Dim T As Siberix.Report.Table.ITable = Cell.AddTable
            Dim R As Siberix.Report.Table.IRow = T.AddRow
            Dim C As Siberix.Report.Table.ICell

            C = R.AddCell
            C.Paddings.Vertical = 2
            C.Paddings.Horizontal = 3
            C.Width = New Siberix.Report.RelativeWidth(100)
            Text = C.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazione

            ' Also reused by the billing box below, where each branch reassigns it before use.
            Dim IndirizzoConsegna As PWKernel.FunzioniElementi.AnagraficaIndirizzo = Nothing

            ' Delivery address priority: first the explicit IndirizzoClieSped, then the first
            ' address of the shipping party, then the first address of the holder, then the
            ' holder's name alone. The first line is the address description, else the shipping
            ' party's name, else the holder's name.
            If TestataFattura.IndirizzoClieSped <> 0 Then

                ' This overload takes only the address key; the billing lookup further down also
                ' passes DBData.
                IndirizzoConsegna = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)

                Dim s As String = ""
                If (IndirizzoConsegna.Descrizione & "").Trim <> "" Then
                    s &= IndirizzoConsegna.Descrizione
                ElseIf (IntestatarioSpedizione.Codice & "").Trim <> "" Then
                    s &= IntestatarioSpedizione.RagioneSociale
                Else
                    s &= Intestatario.RagioneSociale
                End If

                ' Worked example: Via "Roma", Civico "10", CAP "00100", Localita "Roma" and
                ' Provincia "RM", with nation text N from the lookup, give the lines "Roma, 10"
                ' and "00100 Roma (RM)  N". The double space comes from the space after ")" plus
                ' the one before the nation.
                s &= vbNewLine & IndirizzoConsegna.Via & ", " & IndirizzoConsegna.Civico
                s &= vbNewLine & IndirizzoConsegna.CAP & " " & IndirizzoConsegna.Localita
                ' With a blank province, the same data give "00100 Roma N", with a single space
                ' before the nation.
                If (IndirizzoConsegna.Provincia & "").Trim <> "" Then
                    s &= " (" & IndirizzoConsegna.Provincia & ") "
                End If
                ' The nation code is looked up by CODICE in an_nazioni; a missing description
                ' leaves only the trailing space.
                s &= " " & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoConsegna.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                Text.AddContent(s)

            ElseIf (IntestatarioSpedizione.Indirizzi IsNot Nothing) AndAlso (IntestatarioSpedizione.Indirizzi.Count > 0) Then

                ' Only the first of the shipping party's addresses is used, whatever the rest of
                ' the list holds.
                IndirizzoConsegna = CType(IntestatarioSpedizione.Indirizzi(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)

                Dim s As String = ""
                If (IndirizzoConsegna.Descrizione & "").Trim <> "" Then
                    s &= IndirizzoConsegna.Descrizione
                ElseIf (IntestatarioSpedizione.Codice & "").Trim <> "" Then
                    s &= IntestatarioSpedizione.RagioneSociale
                Else
                    s &= Intestatario.RagioneSociale
                End If

                s &= vbNewLine & IndirizzoConsegna.Via & ", " & IndirizzoConsegna.Civico
                s &= vbNewLine & IndirizzoConsegna.CAP & " " & IndirizzoConsegna.Localita

                If (IndirizzoConsegna.Provincia & "").Trim <> "" Then
                    s &= " (" & IndirizzoConsegna.Provincia & ") "
                End If

                s &= " " & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoConsegna.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
                Text.AddContent(s)

            ElseIf (Intestatario.Indirizzi.Count > 0) Then

                ' In this fallback the province is printed without parentheses. A "c.a." line with
                ' the document contact, if one is set, and the address phone are added.
                IndirizzoConsegna = CType(Intestatario.Indirizzi(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)

                Dim s As String = ""
                If (IndirizzoConsegna.Descrizione & "").Trim <> "" Then
                    s &= IndirizzoConsegna.Descrizione
                Else
                    s &= Intestatario.RagioneSociale
                End If

                s &= vbNewLine & IndirizzoConsegna.Via & ", " & IndirizzoConsegna.Civico
                ' In this branch the province is joined with a single space, and there is no
                ' nation lookup.
                s &= vbNewLine & IndirizzoConsegna.CAP & " " & IndirizzoConsegna.Localita & " " & IndirizzoConsegna.Provincia
                ' The "c.a.: " label is appended before the contact check, so it prints even when
                ' no contact name follows.
                s &= vbNewLine & "c.a.: "

                If (TestataFattura.ContattoRiFSpedizione & "").Trim <> "" Then
                    ' The contact is loaded as a registry entry without addresses; only its name
                    ' is used.
                    Dim ContattoRifDoc As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ContattoRiFSpedizione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunIndirizzo, False, False, False, False, False)
                    ' The contact's name is added only when the lookup returned a Codice.
                    If ContattoRifDoc.Codice IsNot Nothing Then
                        s &= ContattoRifDoc.RagioneSociale
                    End If
                End If
                ' "Tel: " is added even when the address has no phone, leaving the label alone on
                ' its line.
                s &= vbNewLine & "Tel: " & IndirizzoConsegna.Telefono

                Text.AddContent(s)

            Else

                ' Last fallback: the holder's name followed by a line break, with no address
                ' lines.
                Dim s As String = Intestatario.RagioneSociale & vbNewLine

                Text.AddContent(s)

            End If


            ' Spacer between the two boxes, as in the caption row.
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestatario
            Text.AddContent(" ")

            ' intestatario fattura '
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 3
            Cell.Width = New Siberix.Report.RelativeWidth(45)
            ' Same LightGray frame as the delivery box.
            Cell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' The billing box's inner table; the address, VAT and fiscal code rows all go into it.
            T = Cell.AddTable
            R = T.AddRow

            ' The billing client must resolve. A blank Codice throws and stops the heading here.
            Dim ClienteFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaIndirizzoPrefPag, False, True, False, False, False)
            If (ClienteFatturazione.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            ' Full-width cell with 3 of horizontal padding for the address text.
            C = R.AddCell
            C.Paddings.Horizontal = 3
            C.Width = New Siberix.Report.RelativeWidth(100)
            Text = C.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazione

            ' For the receipt and receipt-reversal causali, the billing box shows only the
            ' IndirizzoClieSped address, and only when one is set; no VAT number row follows. All
            ' other causali show the billing client's address and VAT number.
            If Not ((TestataFattura.Causale <> "RI1") AndAlso (TestataFattura.Causale <> "RI1M") AndAlso (TestataFattura.Causale <> "ER") AndAlso
               (TestataFattura.Causale <> "ERM") AndAlso
               (TestataFattura.Causale <> "EP") AndAlso (TestataFattura.Causale <> "EP2") AndAlso (TestataFattura.Causale <> "RP1") AndAlso
               (TestataFattura.Causale <> "RP2") AndAlso
               (TestataFattura.Causale <> "NP1") AndAlso (TestataFattura.Causale <> "RN")) OrElse (TestataFattura.Causale = "SP") Then
                'intestazione'
                If TestataFattura.IndirizzoClieSped <> 0 Then

                    ' Same composition as the delivery box's first branch, so for these causali
                    ' both boxes can show the same address.
                    IndirizzoConsegna = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)

                    Dim s As String = ""
                    If (IndirizzoConsegna.Descrizione & "").Trim <> "" Then
                        s &= IndirizzoConsegna.Descrizione
                    ElseIf (IntestatarioSpedizione.Codice & "").Trim <> "" Then
                        s &= IntestatarioSpedizione.RagioneSociale
                    Else
                        s &= Intestatario.RagioneSociale
                    End If

                    s &= vbNewLine & IndirizzoConsegna.Via & ", " & IndirizzoConsegna.Civico
                    s &= vbNewLine & IndirizzoConsegna.CAP & " " & IndirizzoConsegna.Localita
                    If (IndirizzoConsegna.Provincia & "").Trim <> "" Then
                        s &= " (" & IndirizzoConsegna.Provincia & ") "
                    End If
                    s &= " " & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoConsegna.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                    Text.AddContent(s)

                End If
            Else
                ' An explicit billing address that cannot be loaded throws. The catch then drops
                ' the rest of the heading, including payment and bank rows.
                If TestataFattura.IndirizzoClieFatt > 0 Then
                    IndirizzoConsegna = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)
                    ' The loaded address is checked by its Codice; zero or less counts as not
                    ' found.
                    If IndirizzoConsegna.Codice <= 0 Then
                        Throw New Exception("er_Indirizzo_" & TestataFattura.IndirizzoClieFatt)
                    End If
                    ' Here the first line is always the billing client's name, never the address
                    ' description.
                    Dim s As String = ClienteFatturazione.RagioneSociale & vbNewLine & IndirizzoConsegna.Via & ", " & IndirizzoConsegna.Civico
                    s &= vbNewLine & IndirizzoConsegna.CAP & " " & IndirizzoConsegna.Localita
                    If (IndirizzoConsegna.Provincia & "").Trim <> "" Then
                        s &= " (" & IndirizzoConsegna.Provincia & ") "
                    End If
                    s &= " " & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoConsegna.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
                    Text.AddContent(s)
                Else
                    ' First address of the billing client, as loaded with the preferred-payment
                    ' mode.
                    If ClienteFatturazione.Indirizzi IsNot Nothing AndAlso ClienteFatturazione.Indirizzi.Count > 0 Then
                        IndirizzoConsegna = CType(ClienteFatturazione.Indirizzi(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                        Dim s As String = ClienteFatturazione.RagioneSociale & vbNewLine & IndirizzoConsegna.Via & ", " & IndirizzoConsegna.Civico
                        s &= vbNewLine & IndirizzoConsegna.CAP & " " & IndirizzoConsegna.Localita
                        If (IndirizzoConsegna.Provincia & "").Trim <> "" Then
                            s &= " (" & IndirizzoConsegna.Provincia & ") "
                        End If
                        s &= " " & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoConsegna.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""
                        Text.AddContent(s)
                    Else
                        ' With no address at all, only the name is printed.
                        Dim s As String = ClienteFatturazione.RagioneSociale
                        Text.AddContent(s)
                    End If
                End If
                ' The VAT row is a new row of the same inner table, under the address.
                R = T.AddRow
                C = R.AddCell()
                C.Paddings.Horizontal = 3
                C.Width = New Siberix.Report.RelativeWidth(100)
                Text = C.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StileIntestazione
                If Language.ContainsKey("best_piva") Then
                    ' The translated label is upper-cased; a missing key leaves the raw key in
                    ' lower case.
                    Vettore = Language("best_piva").ToUpper
                Else
                    Vettore = "best_piva"
                End If
                ' With no VAT number the whole row becomes a blank, label included.
                If ClienteFatturazione.PartitaIVA <> "" Then
                    ' In Visual Basic a Nothing string compares equal to "", so a PartitaIVA of
                    ' Nothing also takes the blank branch.
                    Vettore &= " " & ClienteFatturazione.PartitaIVA.ToUpper
                Else
                    Vettore = " "
                End If
                Text.AddContent(Vettore)
            End If

            ' The fiscal code row goes into the billing box's inner table. For receipt causali it
            ' follows the address, or stands alone when no address was printed.
            R = T.AddRow
            C = R.AddCell
            C.Paddings.Horizontal = 3
            C.Width = New Siberix.Report.RelativeWidth(100)
            Text = C.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazione
            ' Same label rule as the VAT row: the translated label in upper case, the key as is.
            If Language.ContainsKey("best_codfiscale") Then
                Vettore = Language("best_codfiscale").ToUpper
            Else
                Vettore = "best_codfiscale"
            End If
            ' As with the VAT number, a blank fiscal code blanks the label too. This row is
            ' printed for every causale.
            If ClienteFatturazione.CodiceFiscale <> "" Then
                Vettore &= " " & ClienteFatturazione.CodiceFiscale.ToUpper
            Else
                Vettore = " "
            End If
            Text.AddContent(Vettore)


            Row = Table.AddRow
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(9)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRoot
            ' The payment row has a 9-wide label cell and a 92-wide value cell.
            If Language.ContainsKey("best_pagamento") Then
                Text.AddContent(Language("best_pagamento"))
            Else
                Text.AddContent("best_pagamento")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(92)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRootTitle
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                ' Payment terms in the holder's language first, falling back to the plain
                ' DESCRIZIONE of an_modpag.
                Dim s As String = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modpag", TestataFattura.ModalitaPagamento, Intestatario.Lingua, True) & "").Trim
                If s <> "" Then
                    Text.AddContent(s)
                Else
                    ' Falls back to the plain DESCRIZIONE; appending "" turns a Nothing result
                    ' into an empty string.
                    Text.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If
            Else
                ' A blank payment code prints a single space and skips both lookups.
                Text.AddContent(" ")
            End If

            ' Bank row of six cells: label 14, description 29, IBAN label 7, IBAN 29, BIC label 5,
            ' BIC 20.
            Row = Table.AddRow
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(14)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRoot
            If Language.ContainsKey("best_bancaappoggio") Then
                Text.AddContent(Language("best_bancaappoggio"))
            Else
                Text.AddContent("best_bancaappoggio")
            End If

            Dim BicBanca As String = ""
            Dim IbanBanca As String = ""
            Dim DescrizioneBanca As String = ""

            ' Bank details are read from the system database, not the company one. When the bank
            ' is unknown or has no CodiceBanca, description, IBAN and BIC cells stay empty.
            If TestataFattura.BancaAppoggio <> "" Then
                ' Runs only when BancaAppoggio is not ""; a Nothing value also compares equal to
                ' "" in Visual Basic, so it skips the lookup too.
                Dim BancaAzienda As PWKernel.FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(DBSys, TestataFattura.BancaAppoggio, True)
                If (BancaAzienda.CodiceBanca & "").Trim <> "" Then
                    BicBanca = BancaAzienda.Bic
                    IbanBanca = BancaAzienda.Iban
                    DescrizioneBanca = BancaAzienda.Descrizione
                End If
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(29)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRootTitle
            ' An empty description leaves the cell without content, while the IBAN and BIC labels
            ' still print.
            If DescrizioneBanca <> "" Then
                Text.AddContent(DescrizioneBanca)
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(7)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRoot
            If Language.ContainsKey("best_iban") Then
                Text.AddContent(Language("best_iban"))
            Else
                Text.AddContent("best_iban")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(29)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRootTitle
            If IbanBanca <> "" Then
                ' IBAN and BIC are upper-cased before printing; the bank description is printed as
                ' stored.
                Text.AddContent(IbanBanca.ToUpper)
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRoot
            If Language.ContainsKey("best_bic") Then
                Text.AddContent(Language("best_bic"))
            Else
                Text.AddContent("best_bic")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRootTitle
            If BicBanca <> "" Then
                Text.AddContent(BicBanca.ToUpper)
            End If

        Catch ex As Exception
            ' Logged against the current user; rows added before the failure stay in the heading.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#Region "RigheDoc"

    ''' <summary>
    ''' Adds the column header, the lines, the page-break divider and a stretcher that fills the
    ''' remaining page space.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal AssociaRigheUguali As Boolean, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita)

        ' Each step called below catches its own exceptions, so this catch only sees failures in
        ' building the row, the nested table and the stretcher.
        Try

            Dim Row As Siberix.Report.Table.IRow = Nothing
            Dim Cell As Siberix.Report.Table.ICell = Nothing

            ' The lines go into their own row of the inner table, below the heading held in its
            ' Header.
            Row = TablePrincipale.AddRow
            Cell = Row.AddCell
            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable

            ' Vertical spacing of 3 around the line table.
            Table.Spacings.Vertical = 3

            PDF_Body_Dati_RigheDoc_Header(Table, TestataFattura)

            ' Lines, and with them the per-code taxable sums in ElencoImponibili, are produced
            ' one by one when AssociaRigheUguali is False, merged when it is True.
            If AssociaRigheUguali = False Then
                ' Only the ungrouped layout receives the holder and the causale, which it uses for
                ' descriptions, the gift label and the amount inversion.
                PDF_Body_DatiDoc_RigheDoc_Dati(DBData, Table, TestataFattura, ElencoImponibili, Intestatario, ObjCausale)
            Else
                PDF_Body_DatiDoc_RigheDoc_Dati_AssociaRigheUguali(DBData, Table, TestataFattura, ElencoImponibili)
            End If

            ' The divider is a property of the line table. It is set after the rows and shows only
            ' where that table breaks.
            PDF_Body_DatiDoc_Divider(DBData, Table)

            Row = Table.AddRow
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(100)
            ' The stretcher sits in a group in the last row of the line table, after all lines and
            ' notes.
            Dim Group As Siberix.Report.IGroup = Cell.AddGroup
            Dim Stretcher As Siberix.Report.IStretcher = Group.AddStretcher
            ' The stretcher takes up the free space in the line area, leaving a clearance of 140
            ' below it.
            Stretcher.Clearance = 140

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Column header for the line table, repeated on every page. The price label carries the
    ''' currency symbol when the invoice has a currency.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)

        ' A failure is logged and leaves the line table without its column header; the lines still
        ' print.
        Try

            ' One 7pt style for every column caption.
            Dim Stile As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)

            'Intestazione'
            Dim header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            header.Repeat = True
            ' The header holds one cell with a nested table whose single row carries the eight
            ' captions.
            Dim cell As Siberix.Report.Table.ICell = header.AddCell

            Dim Table As Siberix.Report.Table.ITable = cell.AddTable
            Table.Spacings.All = 0

            Dim Row As Siberix.Report.Table.IRow = Table.AddRow

            ' codice '
            cell = Row.AddCell
            ' Only the first caption cell has a left border and only the last a right one. With
            ' top and bottom borders on all of them, the captions form one framed strip.
            cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Width = New Siberix.Report.RelativeWidth(15)
            ' Each caption cell has a fixed height of 25, with its content centred vertically.
            cell.Height = New Siberix.Report.FixedHeight(25)
            cell.Paddings.Vertical = 5
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim text As Siberix.Report.Text.IText = cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Stile
            If Language.ContainsKey("best_codarticolo") Then
                text.AddContent(Language("best_codarticolo"))
            Else
                text.AddContent("best_codarticolo")
            End If

            ' descrizione '
            cell = Row.AddCell
            cell.Width = New Siberix.Report.RelativeWidth(35)
            cell.Height = New Siberix.Report.FixedHeight(25)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Paddings.Vertical = 5
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = Stile
            If Language.ContainsKey("best_descrizione") Then
                text.AddContent(Language("best_descrizione"))
            Else
                text.AddContent("best_descrizione")
            End If

            ' um '
            cell = Row.AddCell
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Width = New Siberix.Report.RelativeWidth(5)
            cell.Height = New Siberix.Report.FixedHeight(25)
            cell.Paddings.Vertical = 5
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = Stile
            If Language.ContainsKey("best_um") Then
                text.AddContent(Language("best_um"))
            Else
                text.AddContent("best_um")
            End If

            ' qta '
            cell = Row.AddCell
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Width = New Siberix.Report.RelativeWidth(10)
            cell.Height = New Siberix.Report.FixedHeight(25)
            cell.Paddings.Vertical = 5
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = Stile
            If Language.ContainsKey("best_qta") Then
                text.AddContent(Language("best_qta"))
            Else
                text.AddContent("best_qta")
            End If

            ' Prezzo '
            cell = Row.AddCell
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Width = New Siberix.Report.RelativeWidth(10)
            cell.Height = New Siberix.Report.FixedHeight(25)
            cell.Paddings.Vertical = 5
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = Stile
            ' The price caption is built as a string so the currency symbol can be appended to it.
            Dim PrezzoIntestazione As String = ""
            If Language.ContainsKey("best_prezzo") Then
                PrezzoIntestazione = Language("best_prezzo")
            Else
                PrezzoIntestazione = "best_prezzo"
            End If
            If TestataFattura.Valuta <> "" Then
                ' The currency symbol is looked up in an_Nazioni by CODICEVALUTA, using the global
                ' database rather than the company one.
                PrezzoIntestazione &= "  " & Utility.GetCodeValue(Login.DBGlobalString, "an_Nazioni", TestataFattura.Valuta, "CODICEVALUTA", "SIMBOLOVALUTA", False, Nothing, "")
            End If
            ' With a currency, the caption is the price label, two spaces and the symbol:
            ' "<prezzo>  S" if the lookup returns S.
            text.AddContent(PrezzoIntestazione)

            ' sconto '
            cell = Row.AddCell
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Width = New Siberix.Report.RelativeWidth(19)
            cell.Height = New Siberix.Report.FixedHeight(25)
            cell.Paddings.Vertical = 5
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = Stile
            If Language.ContainsKey("best_sconti") Then
                text.AddContent(Language("best_sconti"))
            Else
                text.AddContent("best_sconti")
            End If

            ' Importo '
            cell = Row.AddCell
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Width = New Siberix.Report.RelativeWidth(10)
            cell.Height = New Siberix.Report.FixedHeight(25)
            cell.Paddings.Vertical = 5
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = Stile
            If Language.ContainsKey("best_importo") Then
                text.AddContent(Language("best_importo"))
            Else
                text.AddContent("best_importo")
            End If

            ' imposta '
            cell = Row.AddCell
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            ' This right border closes the framed strip.
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Width = New Siberix.Report.RelativeWidth(5)
            cell.Height = New Siberix.Report.FixedHeight(25)
            cell.Paddings.Vertical = 5
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = Stile
            If Language.ContainsKey("best_codiva") Then
                text.AddContent(Language("best_codiva"))
            Else
                text.AddContent("best_codiva")
            End If

            header.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the heading notes, then the lines grouped by delivery note and order, then the
    ''' reference to the original invoice, the bottom notes and one row per deposit. Each priced
    ''' line is also added to ElencoImponibili.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita)

        ' A failure anywhere below is logged and drops everything not yet printed; rows already
        ' added stay.
        Try

            ' 8pt style for plain line text; the code cell uses the bold variant.
            Dim StileRiga As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StileGrassetto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileGrassetto_Corsivo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' Setting Bold on the italic font makes the delivery-note and order headings bold
            ' italic.
            StileGrassetto_Corsivo.Font.Bold = True
            Dim StileRigheBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9), Siberix.Graphics.Brushes.Black)

            ' A local order helper, built from the same Login, used only for the order headings.
            Dim OrdineVendita As New PWKernel.FunzioniOrdiniVendita(Login)

            ' Reused for the delivery-note heading text, the product code cell and the gift label.
            Dim SoloRif As String = ""

            Dim Row As Siberix.Report.Table.IRow = Nothing
            Dim Cell As Siberix.Report.Table.ICell = Nothing
            Dim Text As Siberix.Report.Text.IText = Nothing

            'note where fatt = true'
            Dim Note As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.AsArray, PWKernel.FunzioniCommenti.NoteDaRecuperare.NoteTestata)
            For Each Nota As PWKernel.FunzioniCommenti.Nota In Note
                ' Only heading notes flagged FATTURA = true (any case) are printed. The same list
                ' is scanned again later for the FONDO notes.
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(100)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileRiga
                    ' The note text is printed as stored, in a full-width row.
                    Text.AddContent(Nota.Nota)
                End If
            Next

            Dim ImportoTotale As Decimal = 0
            ' Starts as "", so any non-empty order key on the first line goes through the order
            ' heading check.
            Dim OldChiaveOrdine As String = ""
            ' Starting with "" and 0 means a first line with a blank reference and date 0 prints
            ' no reference.
            Dim OldRiferimenti As String = ""
            Dim OldDataRiferimenti As Integer = 0

            ' Lines are fetched with their notes as arrays, which
            ' PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata prints under each line.
            Dim ArrRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.AsArray, "", "")

            ' Keys compare as strings with the SortedList's default comparer, which sets the group
            ' order described below.
            Dim DDTOrdiniArraylist As New SortedList

            For Each ObjRigaFattura As FunzioniFattureVendita.RigaFattura In ArrRighe
                ' Invoice lines are grouped under the text key "ChiaveDDT-ChiaveOrdine" in a
                ' SortedList. Groups therefore come out in string order of that key, not numeric
                ' order: "12-40" prints before "3-7" because "1" sorts before "3". All lines that
                ' share both keys print together, even if they were not adjacent in ArrRighe.
                ' Inside a group, lines keep the order RecuperaRigheFatturaVendita returned them
                ' in.
                If DDTOrdiniArraylist.ContainsKey(ObjRigaFattura.ChiaveDDT & "-" & ObjRigaFattura.ChiaveOrdine) = True Then
                    Dim PArr As ArrayList = DDTOrdiniArraylist(ObjRigaFattura.ChiaveDDT & "-" & ObjRigaFattura.ChiaveOrdine)
                    ' PArr is the list already stored under this key, so adding to it extends the
                    ' group in place.
                    PArr.Add(ObjRigaFattura)
                    DDTOrdiniArraylist(ObjRigaFattura.ChiaveDDT & "-" & ObjRigaFattura.ChiaveOrdine) = PArr
                Else
                    Dim pArr As New ArrayList
                    pArr.Add(ObjRigaFattura)
                    ' A new key starts a group holding just this line.
                    DDTOrdiniArraylist.Add(ObjRigaFattura.ChiaveDDT & "-" & ObjRigaFattura.ChiaveOrdine, pArr)
                End If
            Next

            ' The enumerator yields the groups in key order; each value is the ArrayList of that
            ' group's lines.
            Dim I As IDictionaryEnumerator = DDTOrdiniArraylist.GetEnumerator
            Dim ChiaveDDT As String = ""
            While I.MoveNext
                Dim KV As DictionaryEntry = I.Current
                If (KV.Key & "").Trim <> "" Then
                    ' Only the part before the first "-" is taken as the delivery note key. A
                    ' delivery note heading is printed only when this part differs from the
                    ' previous group's. So consecutive groups of the same delivery note with
                    ' different orders share one heading.
                    Dim S() As String = KV.Key.split("-")
                    ' On the first group ChiaveDDT is "", so any delivery-note part differs and
                    ' the heading check runs.
                    If ChiaveDDT <> S(0) Then
                        'ddt diverso per inserimento riferimento ddt'
                        ChiaveDDT = S(0)
                        ' A fresh empty header is used for each new delivery note.
                        Dim TestataDDT As New PWKernel.FunzioniDDTVendita.TestataDDTVendita
                        ' A delivery note key of 0 prints no heading. ChiaveDDT still records it,
                        ' so the next non-zero key prints its heading. A key that does not resolve
                        ' throws and ends the whole line section: the catch at the end logs it,
                        ' and the remaining lines, bottom notes and deposits are not printed.
                        If CDbl(ChiaveDDT) > 0 Then
                            TestataDDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
                            If TestataDDT.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataDDTVendita")
                            End If
                            Row = Table.AddRow
                            Cell = Row.AddCell
                            Cell.Width = New Siberix.Report.RelativeWidth(100)
                            Cell.Paddings.Vertical = 3
                            Cell.Paddings.Horizontal = 3
                            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            ' Bold italic for the delivery-note heading.
                            Text.Style = StileGrassetto_Corsivo


                            If Language.ContainsKey("best_riferimento") Then
                                ' Worked example: NumeroDDT "45" and DataDDT 20210305 give
                                ' "<riferimento> <numddt> 45 <dataddt> 05/03/2021". Each label
                                ' comes from the dictionary or, when missing, shows as its key.
                                SoloRif = Language("best_riferimento") & " "
                            Else
                                SoloRif = "best_riferimento "
                            End If
                            'num ddt'
                            If Language.ContainsKey("best_numddt") Then
                                SoloRif &= Language("best_numddt")
                            Else
                                SoloRif &= "best_numddt"
                            End If
                            SoloRif &= " " & TestataDDT.NumeroDDT & " "

                            If Language.ContainsKey("best_dataddt") Then
                                SoloRif &= Language("best_dataddt")
                            Else
                                SoloRif &= "best_dataddt"
                            End If
                            ' DataDDT must be a valid yyyyMMdd value; otherwise ParseExact throws
                            ' and ends the line section.
                            SoloRif &= " " & DateTime.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                            Text.AddContent(SoloRif)
                        End If
                    End If
                    ' Lines of one group print in the order they were added, which is their order
                    ' in ArrRighe.
                    For Each objRiga As FunzioniFattureVendita.RigaFattura In KV.Value
                        ' Reset for every line. It only records that this same line's order
                        ' heading already carries its reference, which keeps the check below from
                        ' printing it a second time.
                        Dim ContieneRiferimentiFattura As Boolean = False

                        'ordine'
                        If OldChiaveOrdine <> objRiga.ChiaveOrdine.ToString Then
                            Dim PrimoRif As String = ""
                            ' OldChiaveOrdine carries over between groups. So when the last line
                            ' of one group and the first of the next share an order, no second
                            ' order heading prints. A key of 0 is recorded too, so a later
                            ' non-zero order still gets its heading.
                            OldChiaveOrdine = objRiga.ChiaveOrdine.ToString
                            Dim TestataOrdine As New FunzioniOrdiniVendita.TestataOrdineVendita
                            ' Order key 0 prints no order heading. Any reference on such a line
                            ' can then only appear as its own row from the test further down.
                            If CDbl(OldChiaveOrdine) > 0 Then
                                TestataOrdine = OrdineVendita.RecuperaTestataOrdineVendita(DBData, OldChiaveOrdine)
                                If TestataOrdine.Chiave <= 0 Then
                                    ' The failing order key is added to the message before the
                                    ' throw ends the line section.
                                    Throw New Exception("er_RecuperaTestataOrdineVendita_" & OldChiaveOrdine)
                                End If

                                Row = Table.AddRow
                                Cell = Row.AddCell
                                Cell.Width = New Siberix.Report.RelativeWidth(100)
                                Cell.Paddings.Vertical = 3
                                Cell.Paddings.Horizontal = 3
                                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                                Text = Cell.AddText
                                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Text.Style = StileGrassetto_Corsivo


                                'num conferma'
                                If Language.ContainsKey("best_nsconferma") Then
                                    ' A translated label gets a leading space; a missing key gives
                                    ' "best_nsconferma" without one. Example: order number 77
                                    ' gives " <nsconferma>: 77 ".
                                    PrimoRif = " " & Language("best_nsconferma")
                                Else
                                    PrimoRif = "best_nsconferma"
                                End If
                                PrimoRif &= ": " & TestataOrdine.NumeroOrdine
                                PrimoRif &= " " 'data conferma'
                                ' The order date and any reference are added only when DataOrdine
                                ' is a valid date. An order without one shows only its number.
                                If Utility.IsDate(TestataOrdine.DataOrdine) Then
                                    If Language.ContainsKey("best_del") Then
                                        PrimoRif &= Language("best_del")
                                    Else
                                        PrimoRif &= "best_del"
                                    End If
                                    ' The order date is parsed as yyyyMMdd and printed as
                                    ' dd/MM/yyyy.
                                    PrimoRif &= " " & DateTime.ParseExact(TestataOrdine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

                                    ' The reference is printed unless Riferimenti is blank or
                                    ' equal to the previous one AND DataRiferimenti is 0, equal to
                                    ' the previous one, or already printed. So either a new text
                                    ' reference or a new non-zero date gets appended to the order
                                    ' heading. At this point ContieneRiferimentiFattura is always
                                    ' False for the current line.
                                    If (((objRiga.Riferimenti & "").Trim = "" OrElse objRiga.Riferimenti = OldRiferimenti) AndAlso (objRiga.DataRiferimenti = 0 OrElse objRiga.DataRiferimenti = OldDataRiferimenti OrElse ContieneRiferimentiFattura = True)) = False Then
                                        'stampo riferimento fattura'
                                        OldRiferimenti = objRiga.Riferimenti
                                        ' Updating the trackers here makes the per-line test
                                        ' further down see this reference as already shown.
                                        OldDataRiferimenti = objRiga.DataRiferimenti
                                        If Language.ContainsKey("best_riferimenti") Then
                                            ' With a translated label, two spaces separate the
                                            ' order date from the reference label.
                                            PrimoRif &= "  " & Language("best_riferimenti")
                                        Else
                                            PrimoRif &= "best_riferimenti"
                                        End If
                                        PrimoRif &= ": "
                                        ' If the text reference is blank but the date is new, the
                                        ' heading ends with the label and ": ", and
                                        ' ContieneRiferimentiFattura stays False. The per-line
                                        ' test below then sees the date as already recorded and
                                        ' prints no row of its own.
                                        If (OldRiferimenti & "").Trim <> "" Then
                                            PrimoRif &= OldRiferimenti
                                            PrimoRif &= " " 'data riferimento'
                                            If Utility.IsDate(OldDataRiferimenti) Then
                                                If Language.ContainsKey("best_del") Then
                                                    PrimoRif &= Language("best_del")
                                                Else
                                                    PrimoRif &= "best_del"
                                                End If
                                                PrimoRif &= " " & DateTime.ParseExact(OldDataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                                            End If
                                            ' Set only when a text reference was appended to the
                                            ' order heading.
                                            ContieneRiferimentiFattura = True
                                        End If
                                    End If
                                End If

                                ' The heading row is added even when only the order number is
                                ' known.
                                Text.AddContent(PrimoRif)


                            End If
                        End If

                        ' Same test as in the order heading. A reference not yet shown, either in
                        ' this line's order heading or by an earlier line, gets its own row.
                        ' Example: three consecutive lines with reference "A" and the same date
                        ' print it once. A fourth line with "B" prints again.
                        If (((objRiga.Riferimenti & "").Trim = "" OrElse objRiga.Riferimenti = OldRiferimenti) AndAlso (objRiga.DataRiferimenti = 0 OrElse objRiga.DataRiferimenti = OldDataRiferimenti OrElse ContieneRiferimentiFattura = True)) = False Then
                            PDF_DatiDoc_RigheDoc_Dati_Riferimenti(Table, objRiga)
                        End If
                        ' Updated after every line, including lines with a blank reference. With
                        ' "A", then a blank line, then "A" again, the second "A" counts as new and
                        ' is printed again.
                        OldRiferimenti = objRiga.Riferimenti
                        OldDataRiferimenti = objRiga.DataRiferimenti

                        ' The line's reference record supplies the customer code shown under the
                        ' product code.
                        Dim Referenza As PWKernel.FunzioniFattureVendita.ReferenzaRiga = FunzioniFattureVendita.RecuperaReferenzaRiga(DBData, objRiga.Chiave)

                        Dim DescrizioneRiga As String = ""
                        Select Case objRiga.TipoRiga
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto
                                ' The product is loaded together with its short descriptions in
                                ' other languages, which the loop below scans.
                                Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, objRiga.Prodotto, True, True)
                                If Prodotto.DescrizioniBreviInLingua IsNot Nothing AndAlso Prodotto.DescrizioniBreviInLingua.Count > 0 Then
                                    For Each DES As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniBreviInLingua
                                        ' The first short description or note in the holder's
                                        ' language wins. The language match ignores case.
                                        If DES.Lingua.ToLower = Intestatario.Lingua.ToLower AndAlso (DES.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DescBrevestandard OrElse DES.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Note) Then
                                            DescrizioneRiga = DES.Valore
                                            Exit For
                                        End If
                                    Next
                                End If
                            ' Exempt, description, comment and labour rows print the text stored
                            ' on the line.
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaEsenteIva, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDescrizione, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaManodopera
                                DescrizioneRiga = objRiga.DescrizioneProdotto
                        End Select
                        ' Any row type without its own description, including a product with no
                        ' text in the holder's language, falls back to DescrizioneProdotto.
                        If (DescrizioneRiga & "").Trim = "" Then
                            DescrizioneRiga = objRiga.DescrizioneProdotto
                        End If

                        ' Holds only the value shown in the amount cell; the VAT summary uses
                        ' ImponibileIva, computed further down.
                        Dim PImponibileIva As Decimal

                        ' Each line row has eight cells with relative widths 15, 31, 4, 10, 12,
                        ' 15, 12 and 5.
                        Row = Table.AddRow

                        Cell = Row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(15)
                        ' Every cell of the line row has a dotted LightGray bottom border, which
                        ' draws a dotted rule under each line.
                        Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StileGrassetto

                        Select Case objRiga.TipoRiga
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaEsenteIva
                                SoloRif = objRiga.Prodotto
                                ' The customer reference code is shown under the product code only
                                ' when it differs from it after trimming.
                                If (Referenza.CodiceReferenza & "").Trim <> "" Then
                                    If Referenza.CodiceReferenza.Trim <> objRiga.Prodotto.Trim Then
                                        ' Example: product "A100" with reference "X-9" prints
                                        ' "A100" and, on the next line, "(X-9)".
                                        SoloRif &= vbNewLine & "(" & Referenza.CodiceReferenza & ")"
                                    End If
                                End If
                                Text.AddContent(SoloRif)
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDescrizione, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaManodopera
                                ' Description, comment and labour rows print a space in the code
                                ' cell; other row types add nothing to it.
                                Text.AddContent(" ")
                        End Select

                        Cell = Row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(31)
                        Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StileRiga
                        Text.AddContent(DescrizioneRiga)

                        Cell = Row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(4)
                        Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                        Text.Style = StileRiga

                        ' Comment rows leave the unit cell empty.
                        If objRiga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                            Text.AddContent(objRiga.UnitaMisura)
                        End If

                        Cell = Row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(10)
                        Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        ' Quantity is printed only when it is positive and the row is a product,
                        ' labour or comment row. Exempt and description rows never show a
                        ' quantity.
                        If objRiga.Quantita > 0 AndAlso (Not (objRiga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaManodopera AndAlso objRiga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto) OrElse (objRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento)) Then
                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                            Text.Style = StileRiga
                            ' Example: quantity 3.5 with two decimals prints 3.50 in a culture
                            ' that uses the dot.
                            Text.AddContent(objRiga.Quantita.ToString("N" & NumeroDecimaliQuantita))
                        End If

                        Cell = Row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(12)
                        Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Text.Style = StileRiga
                        ' A zero price leaves the price cell empty.
                        If objRiga.Prezzo <> 0 Then
                            ' The price uses the value decimal count; 12.5 with two decimals
                            ' prints 12.50.
                            Text.AddContent(objRiga.Prezzo.ToString("N" & NumeroDecimaliValori))
                        End If

                        Cell = Row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(15)
                        Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Text.Style = StileRiga
                        ' Only non-zero discounts are listed, joined with "+". Sconto1 10 and
                        ' Sconto3 5 with two decimals print "10.00%+5.00%" in a culture using the
                        ' dot.
                        Dim Sconto As String = ""
                        If objRiga.Sconto1 <> 0 Then
                            Sconto &= objRiga.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
                        End If
                        If objRiga.Sconto2 <> 0 Then
                            Sconto &= "+" & objRiga.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
                        End If
                        If objRiga.Sconto3 <> 0 Then
                            Sconto &= "+" & objRiga.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
                        End If
                        ' With no discounts the cell gets an empty string.
                        Text.AddContent(Sconto)

                        Cell = Row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(12)
                        Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Text.Style = StileRiga
                        ' Comment rows never get an amount, whatever their price.
                        If objRiga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                            If objRiga.Prezzo <> 0 Then
                                'Se la causale prevede InvertiImportoImposta allora va invertita.'
                                If ObjCausale.InvertiImportoImposta = True Then
                                    PImponibileIva = 0
                                    ' Under InvertiImportoImposta the amount cell shows zero in
                                    ' the value format, for example 0.00 with two decimals.
                                    Text.AddContent(Math.Round(0D, 2).ToString("N" & NumeroDecimaliValori))
                                Else
                                    If objRiga.Omaggio Then
                                        PImponibileIva = 0
                                        If Language.ContainsKey("omaggio") Then
                                            ' A gift line shows the gift label in place of its
                                            ' amount.
                                            SoloRif = Language("omaggio")
                                        Else
                                            SoloRif = "omaggio"
                                        End If
                                        Text.AddContent(SoloRif)
                                    Else
                                        PImponibileIva = objRiga.VaTot
                                        ' Math.Round to two places rounds half to even, then the N
                                        ' format pads or rounds again: with three decimals,
                                        ' 12.3456 becomes 12.35 and prints as 12.350.
                                        Text.AddContent(Math.Round(PImponibileIva, 2).ToString("N" & NumeroDecimaliValori))
                                    End If
                                End If
                            Else
                                ' A zero-price line shows "omaggio" in the amount cell only for
                                ' the receipt and receipt-reversal causali listed here. For every
                                ' other causale the cell stays empty.
                                If Not ((TestataFattura.Causale <> "RI1") AndAlso (TestataFattura.Causale <> "RI1M") AndAlso (TestataFattura.Causale <> "ER") AndAlso (TestataFattura.Causale <> "ERM") AndAlso (TestataFattura.Causale <> "EP") AndAlso (TestataFattura.Causale <> "EP2") AndAlso (TestataFattura.Causale <> "RP1") AndAlso (TestataFattura.Causale <> "RP2") AndAlso (TestataFattura.Causale <> "NP1") AndAlso (TestataFattura.Causale <> "RN")) OrElse (TestataFattura.Causale = "SP") Then
                                    If Language.ContainsKey("omaggio") Then
                                        SoloRif = Language("omaggio")
                                    Else
                                        SoloRif = "omaggio"
                                    End If
                                    Text.AddContent(SoloRif)

                                    PImponibileIva = 0
                                End If
                            End If
                        End If

                        Cell = Row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(5)
                        Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                        Text.Style = StileRiga
                        Dim Esente As String = ""
                        ' When the VAT code has an ESENZIONE text, that text replaces the code in
                        ' the last column.
                        If (objRiga.CodiceIva & "").Trim <> "" Then
                            ' The ESENZIONE text of the VAT code is read from an_assogiva. A blank
                            ' code skips the lookup, and the cell then shows the blank code.
                            Esente = Utility.GetCodeValue(DBData, "an_assogiva", objRiga.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
                        End If
                        If (Esente & "").ToString.Trim <> "" Then
                            Text.AddContent(Esente)
                        Else
                            Text.AddContent(objRiga.CodiceIva)
                        End If

                        ' Taxable base for the VAT summary. Both amounts are rounded half away
                        ' from zero before subtracting. Example: VaTot 10.005 and VaScontoPag
                        ' 0.125 give 10.01 − 0.13 = 9.88. The amount shown in the line uses
                        ' Math.Round's default half-to-even, so the same VaTot 10.005 prints as
                        ' 10.00.
                        Dim ImponibileIva As Decimal = Math.Round(objRiga.VaTot, 2, MidpointRounding.AwayFromZero) - Math.Round(objRiga.VaScontoPag, 2, MidpointRounding.AwayFromZero)
                        If objRiga.Prezzo <> 0 AndAlso objRiga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                            ' Only non-comment rows with a non-zero price are summed, one running
                            ' total per CodiceIva; a repeated code adds to its total. The text
                            ' shown in the amount cell does not affect this sum. Gift rows and
                            ' rows under InvertiImportoImposta contribute VaTot like any other
                            ' row.
                            If ElencoImponibili.ContainsKey(objRiga.CodiceIva) Then
                                ' Hashtable values are boxed, so the sum is copied out as a
                                ' Decimal, increased and written back; without the write-back the
                                ' table would keep the old total.
                                Dim PImporto As Decimal = ElencoImponibili(objRiga.CodiceIva)
                                PImporto += ImponibileIva
                                ElencoImponibili(objRiga.CodiceIva) = PImporto
                            Else
                                'prima volta'
                                Dim PImponibile As New Decimal
                                PImponibile = ImponibileIva
                                ' The first line with a given VAT code creates its entry with this
                                ' line's base.
                                ElencoImponibili.Add(objRiga.CodiceIva, PImponibile)
                            End If
                        End If

                        ' The line's own notes follow directly below its row.
                        PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, objRiga)

                    Next
                End If
            End While


            'Riferimenti fatture originali'
            If ObjCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.Omaggio Then
                If (TestataFattura.RiferimentiFatture & "").Trim <> "" Then
                    ' The original-invoice reference is printed for every causale except the gift
                    ' type. A referenced invoice that cannot be loaded throws, and the bottom
                    ' notes and deposits are not printed.
                    Dim TestataFatturaRif As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, TestataFattura.RiferimentiFatture)
                    If TestataFatturaRif.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataFatturaVendita")
                    End If
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(100)
                    Cell.Paddings.Vertical = 8
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileRiga
                    ' The reference reads "<number> del <dd/MM/yyyy>". The word " del " is fixed
                    ' text here, not taken from the dictionary.
                    Text.AddContent(TestataFatturaRif.NumeroFattura & " del " & DateTime.ParseExact(TestataFatturaRif.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                End If
            End If

            'inserimento ddt riferimento'
            If (TestataFattura.NumeroDDTRiferimento & "").Trim <> "" Then
                ' The delivery-note reference prints for any causale. The gift type uses the
                ' riferimentifatture and datarif labels, all other types ddtriferimento and
                ' dataddtriferimento.
                Dim RiferimentoNumeroDDT As String = ""

                If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Omaggio Then
                    If Language.ContainsKey("riferimentifatture") Then
                        RiferimentoNumeroDDT = Language("riferimentifatture")
                    Else
                        RiferimentoNumeroDDT = "riferimentifatture"
                    End If
                Else
                    If Language.ContainsKey("ddtriferimento") Then
                        RiferimentoNumeroDDT = Language("ddtriferimento")
                    Else
                        RiferimentoNumeroDDT = "ddtriferimento"
                    End If
                End If

                RiferimentoNumeroDDT &= " " & TestataFattura.NumeroDDTRiferimento
                ' The date part is added only when the date is positive and passes IsDate;
                ' otherwise only the label and the number print.
                If (TestataFattura.DataDDTRiferimento > 0) AndAlso (Utility.IsDate(TestataFattura.DataDDTRiferimento)) Then
                    RiferimentoNumeroDDT &= " "
                    If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Omaggio Then
                        If Language.ContainsKey("datarif") Then
                            RiferimentoNumeroDDT &= Language("datarif")
                        Else
                            RiferimentoNumeroDDT &= "datarif"
                        End If
                    Else
                        If Language.ContainsKey("dataddtriferimento") Then
                            RiferimentoNumeroDDT &= Language("dataddtriferimento")
                        Else
                            RiferimentoNumeroDDT &= "dataddtriferimento"
                        End If
                    End If
                    ' Example: number "12" and date 20210401 give "<label> 12 <date label>
                    ' 01/04/2021".
                    RiferimentoNumeroDDT &= " " & DateTime.ParseExact(TestataFattura.DataDDTRiferimento, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If

                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(100)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StileRiga
                Text.AddContent(RiferimentoNumeroDDT)

            End If

            'Note Fondo Carta FT'
            For Each Nota As PWKernel.FunzioniCommenti.Nota In Note
                ' FONDO notes use the same FATTURA flag test as the heading notes.
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(100)
                    Cell.Paddings.Vertical = 8
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileRiga
                    Text.AddContent(Nota.Nota)
                End If
            Next

            'aggiunta Visualizzaggio acconto'
            Dim SQL As String
            ' One row per deposit. DATA must be yyyyMMdd. The footer subtracts the same deposits
            ' again before recalculating due dates.
            SQL = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            ' The query selects every column, but only DATA and VALORE are read below.
            Dim Comando As New Odbc.OdbcCommand(SQL, DBData)
            Dim AdapterTable As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            ' DBData is already open, so Fill leaves it open afterwards; each deposit becomes one
            ' DataTable row.
            AdapterTable.Fill(Tabella)


            For Each ObjRigaAcconto In Tabella.Rows
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(100)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StileRiga
                ' The wording is fixed Italian text, not a dictionary label. Example: DATA
                ' 20210310 and VALORE 150 print "Già pagato con acconto in data 10/03/2021
                ' 150.00" with two decimals. Decimal.Parse reads VALORE through its string form in
                ' the current culture.
                Text.AddContent("Già pagato con acconto in data " & DateTime.ParseExact(ObjRigaAcconto("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(ObjRigaAcconto("VALORE")).ToString("N" & NumeroDecimaliValori))
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


#Region "Prezzi lordi"
    ''' <summary>
    ''' Prints a line's own notes under it. It is shared by the ungrouped and the grouped layouts.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)

        ' A failure is logged and ends the notes for this line only; the caller carries on with
        ' the next line.
        Try

            Dim Row As Siberix.Report.Table.IRow = Nothing
            Dim Cell As Siberix.Report.Table.ICell = Nothing
            Dim Text As Siberix.Report.Text.IText = Nothing

            ' 7pt style, smaller than the 8pt used for line text in the ungrouped layout.
            Dim StileRiga As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)

            'Note di riga'
            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' Prefixing "0" makes a blank TIPONOTA read as 0 in the numeric comparison with
                ' the enum: "" becomes "0", "5" becomes "05", which compares as 5. Only notes
                ' flagged RIPORTASUFATTURA = true (any case) and not of type Certificazione are
                ' printed.
                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso (("0" & Nota.CampiCodice("TIPONOTA")).Trim <> FunzioniCommenti.TipoNota.Certificazione) Then
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(100)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileRiga
                    ' Each qualifying note prints in its own full-width row.
                    Text.AddContent(Nota.Nota)
                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
#End Region
#End Region

    ''' <summary>
    ''' The divider text is the label framed by dashes on both sides.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_Divider(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable)

        ' A failure is logged and leaves the line table without a divider.
        Try


            ' 7pt style for the divider text.
            Dim Stile As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)

            ' An inner divider is printed where the line table breaks across pages, between the
            ' parts.
            Dim divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            divider.Inner = True
            Dim cell As Siberix.Report.Table.ICell = divider.AddCell
            Dim Table As Siberix.Report.Table.ITable = cell.AddTable
            Table.Spacings.All = 0
            ' Zero spacing and padding keep the divider compact.
            Table.Paddings.All = 0

            Dim Row As Siberix.Report.Table.IRow = Table.AddRow

            cell = Row.AddCell
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim text As Siberix.Report.Text.IText = cell.AddText
            text.Style = Stile
            ' Centre alignment is set on the whole text object.
            text.Alignment = Siberix.Report.TextAlignment.Center
            Dim c As String = "--------------- "
            If Language.ContainsKey("best_divider") Then
                c &= Language("best_divider")
            Else
                c &= "best_divider"
            End If
            c &= " ---------------"
            ' Example: with label L the divider reads "--------------- L ---------------".
            text.AddContent(c)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Footer in three parts: the extra VAT descriptions and the CONAI wording, then the due dates
    ''' box, then the VAT box and the totals box side by side.
    ''' </summary>
    Private Sub PDF_Footer_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Container As Siberix.Report.IContainer, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        ' A failure is logged and stops the footer at that point; parts already added stay.
        Try

            ' Bold and plain 8pt styles; the bold one is used only in the placeholder cells at the
            ' end.
            Dim StileRoot As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileRootNormal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StileSpace As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 4), Siberix.Graphics.Brushes.Black)

            ' The footer table is added to the same container after the body table, so it prints
            ' below the lines.
            Dim xTable As Siberix.Report.Table.ITable = Container.AddTable
            ' Horizontal spacing of 20 matches the body table's left and right spacing.
            xTable.Spacings.Horizontal = 20

            ' The first row holds only the additional VAT descriptions.
            Dim Row As Siberix.Report.Table.IRow = xTable.AddRow

            Dim cell As Siberix.Report.Table.ICell
            Dim text As Siberix.Report.Text.IText
            Dim Tabella As Siberix.Report.Table.ITable
            Dim Riga As Siberix.Report.Table.IRow
            Dim Colonna As Siberix.Report.Table.ICell
            Dim Controllo As Integer

            ' Collects the "code - additional text" lines; it stays empty when no code has such a
            ' text.
            Dim ImpIva As String = ""
            ' Sum of per-code tax, used only as the tax argument of the recalculated due dates.
            Dim TotImpIva As Decimal = 0

            ' With an empty table the loop is skipped, so ImpIva stays blank and TotImpIva stays
            ' zero.
            If Not (ElencoImponibili Is Nothing) Then

                ' Hashtable order is unspecified. When several codes carry an additional
                ' description, their lines in ImpIva can come out in any order.
                For Each Obj In ElencoImponibili
                    ' PCodIva ends up as "code - DESCRIZIONE" in both branches below.
                    Dim PCodIva As String = ""
                    ' Appending "" turns a Nothing result into "", so a code without the column
                    ' value counts as having no additional text.
                    Dim PAzienda As String = Utility.GetCodeValue(DBData, "an_assogiva", Obj.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
                    ' Only VAT codes with a DESCRIZIONEAGGIUNTIVA text add a "code - text" line to
                    ' the note printed above the CONAI wording. Codes without one add nothing
                    ' there.
                    If (PAzienda & "").Trim <> "" Then
                        PCodIva = Obj.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Obj.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString
                        If ImpIva.Trim <> "" Then
                            ImpIva &= vbNewLine
                        End If
                        ' Example: codes A and B with additional texts TA and TB give "A - TA" and
                        ' "B - TB" on separate lines, in whatever order the Hashtable yields them.
                        ImpIva &= Obj.key.ToString & " - " & PAzienda

                    Else
                        PCodIva = Obj.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Obj.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString
                    End If

                    ' The boxed sum is converted back to Decimal.
                    Dim ValoreIva As Decimal = Obj.value
                    Dim Iva As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Obj.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1)
                    ' Tax per VAT code, computed from the summed taxable base and the ALIQUOTA
                    ' percentage and rounded half away from zero. Example: base 12.25 at 22 gives
                    ' 0.1225 × 22 = 2.695, printed as 2.70. TotImpIva is used only for the
                    ' recalculated due dates further down. The VAT box prints the stored figures
                    ' from RecuperaListaCoGeImposteFat instead.
                    Dim Imposta As Decimal = Math.Round((ValoreIva / 100) * Iva, 2, MidpointRounding.AwayFromZero)
                    ' Each code's tax is rounded before it is added, so TotImpIva is a sum of
                    ' rounded values, not a rounding of the total.
                    TotImpIva += Imposta

                    ' The description, base and tax of the code are also stored in a
                    ' DescIvaImponibileImposto value.
                    Dim PDatiImponibili As New DescIvaImponibileImposto
                    PDatiImponibili.Desc = PCodIva
                    PDatiImponibili.Imponibile = ValoreIva
                    PDatiImponibili.Imposta = Imposta
                Next


            End If

            '1° Colonna'
            cell = Row.AddCell
            ' First footer row: a full-width cell with the ImpIva text.
            cell.Width = New Siberix.Report.RelativeWidth(100)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = StileRootNormal
            ' An empty ImpIva still adds the cell and its padding.
            text.AddContent(ImpIva)

            ' Second row: the CONAI wording from the dictionary, full width.
            Row = xTable.AddRow

            cell = Row.AddCell
            cell.Width = New Siberix.Report.RelativeWidth(100)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            text = cell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = StileRootNormal
            If Language.ContainsKey("best_dicituraconai") Then
                text.AddContent(Language("best_dicituraconai"))
            Else
                text.AddContent("best_dicituraconai")

            End If

            ' Third row: due-date box 20, VAT box 40 and totals box 35, or cells of 10 and 15 as
            ' placeholders for the last two when the key is not positive.
            Row = xTable.AddRow

            '2° Colonna'
            cell = Row.AddCell
            ' The due-date box has borders on top, left and bottom; the VAT box next to it adds
            ' its own left border.
            cell.Width = New Siberix.Report.RelativeWidth(20)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            cell.Paddings.Vertical = 1
            cell.Paddings.Horizontal = 1
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top

            'Ramo condizioni di pagamento'
            'Tabella'
            Tabella = cell.AddTable
            Riga = Tabella.AddRow

            'Colonna Scadenza'
            Colonna = Riga.AddCell
            Colonna.Paddings.Vertical = 1
            Colonna.Paddings.Horizontal = 1
            ' Date column 45 and amount column 55, the same in every instalment row.
            Colonna.Width = New Siberix.Report.RelativeWidth(45)
            text = Colonna.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = StileRootNormal
            If Language.ContainsKey("best_scadenze") Then
                text.AddContent(Language("best_scadenze"))
            Else
                text.AddContent("best_scadenze")
            End If


            'Colonna Importo'
            Colonna = Riga.AddCell
            Colonna.Paddings.Vertical = 1
            Colonna.Paddings.Horizontal = 1
            Colonna.Width = New Siberix.Report.RelativeWidth(55)
            text = Colonna.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal
            If Language.ContainsKey("best_importo") Then
                text.AddContent(Language("best_importo"))
            Else
                text.AddContent("best_importo")
            End If

            ' Everything from here up to the VAT box runs only for a positive invoice key. With
            ' zero or less, the due-date box keeps only its captions and gets no currency rows.
            Controllo = 1

            'Ctrl acconto x sottrarre il già pagato
            If (TestataFattura.Chiave > 0) Then

                ' SUM over no rows returns DBNull, not 0, which is why the next check exists. With
                ' no deposits, ImportoAcconto stays 0.
                Dim StrSelect As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
                Dim AccoCmd As New Odbc.OdbcCommand(StrSelect, DBData)
                ' ExecuteScalar returns the first column of the first row, which here is the SUM
                ' value.
                Dim Acconto As Object = AccoCmd.ExecuteScalar
                Dim ImportoAcconto As Decimal = 0
                If Not (Acconto Is System.DBNull.Value) Then 'Aggiunto DBNULL SE ACCONTI NON PREVISTI DA ERRORE
                    ' The numeric result is converted to Decimal by Visual Basic's implicit
                    ' conversion.
                    ImportoAcconto = Acconto
                End If

                '1. Scadenze forzate sulla fattura: si stampano cosi come sono.
                '2. Altrimenti scadenze dello scadenziario.
                '3. Altrimenti si ricalcolano le scadenze dalle condizioni di pagamento, meno l'acconto gia pagato.

                Dim CondizioniDiPagamento As ArrayList
                Dim PListaScadenzeFattura As ArrayList

                ' Instalments from the invoice scadenziario, looked up by invoice key with Nothing
                ' as the second argument.
                CondizioniDiPagamento = FunzioniScadenziari.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.Fatture)

                ' Instalments stored on the invoice itself.
                PListaScadenzeFattura = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)

                Dim ObjScadFatt As New PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita
                Dim ObjScadenziario As New PWKernel.FunzioniScadenziari.Scadenza

                Dim ObjScadenza As New PWKernel.FunzioniModalitaPagamento.Scadenza


                ' Both schedule lists are read before choosing. An empty list counts as missing,
                ' so the next source in the order above is used.
                If PListaScadenzeFattura IsNot Nothing AndAlso PListaScadenzeFattura.Count > 0 Then

                    For I = 0 To PListaScadenzeFattura.Count - 1

                        Riga = Tabella.AddRow

                        ' Each item is taken from the ArrayList as an invoice due-date record.
                        ObjScadFatt = PListaScadenzeFattura(I)


                        'Colonna Data Scadenza'
                        Colonna = Riga.AddCell
                        Colonna.Paddings.Vertical = 1
                        Colonna.Paddings.Horizontal = 1
                        Colonna.Width = New Siberix.Report.RelativeWidth(45)
                        text = Colonna.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        text.Style = StileRootNormal
                        ' DataScadenza must be yyyyMMdd; otherwise ParseExact throws and the rest
                        ' of the footer is skipped.
                        text.AddContent(DateTime.ParseExact(ObjScadFatt.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                        'Colonna Importo'
                        Colonna = Riga.AddCell
                        Colonna.Paddings.Vertical = 1
                        Colonna.Paddings.Horizontal = 1
                        Colonna.Width = New Siberix.Report.RelativeWidth(55)
                        text = Colonna.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        text.Style = StileRootNormal
                        text.Paddings.Right = 3
                        ' Negative amounts print without a sign: -250 prints 250.00 with two
                        ' decimals.
                        If ObjScadFatt.Importo < 0 Then 'aggiunto x nota cred. senza ritorno 
                            text.AddContent((-ObjScadFatt.Importo).ToString("N" & NumeroDecimaliValori))
                        Else
                            text.AddContent((ObjScadFatt.Importo.ToString("N" & NumeroDecimaliValori)))
                        End If

                    Next


                ElseIf Not ((CondizioniDiPagamento Is Nothing) OrElse CondizioniDiPagamento.Count = 0) Then



                    For I = 0 To CondizioniDiPagamento.Count - 1

                        Riga = Tabella.AddRow

                        ' Each item is taken from the ArrayList as a scadenziario record.
                        ObjScadenziario = CondizioniDiPagamento(I)
                        'Colonna Data Scadenza'
                        Colonna = Riga.AddCell
                        Colonna.Paddings.Vertical = 1
                        Colonna.Paddings.Horizontal = 1
                        Colonna.Width = New Siberix.Report.RelativeWidth(45)
                        text = Colonna.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        text.Style = StileRootNormal
                        If ObjScadenziario.Importo < 0 Then 'aggiunto x nota cred. senza ritorno 
                            text.AddContent(DateTime.ParseExact(ObjScadenziario.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        Else
                            text.AddContent(DateTime.ParseExact(ObjScadenziario.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        End If

                        'Colonna Importo'
                        Colonna = Riga.AddCell
                        Colonna.Paddings.Vertical = 1
                        Colonna.Paddings.Horizontal = 1
                        Colonna.Width = New Siberix.Report.RelativeWidth(55)
                        text = Colonna.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        text.Style = StileRootNormal
                        text.Paddings.Right = 3
                        ' Same sign rule as the stored invoice instalments.
                        If ObjScadenziario.Importo < 0 Then 'aggiunto x nota cred. senza ritorno
                            text.AddContent(((-ObjScadenziario.Importo).ToString("N" & NumeroDecimaliValori)))
                        Else
                            text.AddContent((ObjScadenziario.Importo.ToString("N" & NumeroDecimaliValori)))
                        End If

                    Next

                Else

                    ' Fallback when neither stored schedule exists. Instalments are recalculated
                    ' from the payment terms, using Totale minus deposits as the base plus
                    ' TotImpIva as the tax. Example: Totale 1000.00 with deposits of 200.00 passes
                    ' 800.00. Deposits reduce the due amounts only in this branch; stored
                    ' schedules print as they are. TotImpIva is zero when no line was summed into
                    ' ElencoImponibili.
                    CondizioniDiPagamento = FunzioniModalitaPagamento.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - ImportoAcconto, TotImpIva, Intestatario.AttributiFinanziari, 0, 0)

                    ' A Nothing or empty result adds no instalment rows, leaving the caption row
                    ' alone above any currency rows.
                    If Not (CondizioniDiPagamento Is Nothing) AndAlso CondizioniDiPagamento.Count > 0 Then

                        For I = 0 To CondizioniDiPagamento.Count - 1

                            Riga = Tabella.AddRow


                            ' Each item is a payment-terms instalment carrying ValoreRata and
                            ' ValoreIva.
                            ObjScadenza = CondizioniDiPagamento(I)

                            'Colonna Data Scadenza'
                            Colonna = Riga.AddCell
                            Colonna.Paddings.Vertical = 1
                            Colonna.Paddings.Horizontal = 1
                            Colonna.Width = New Siberix.Report.RelativeWidth(45)
                            text = Colonna.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = StileRootNormal
                            ' Recalculated dates are formatted the same way as the stored ones.
                            text.AddContent(DateTime.ParseExact(ObjScadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                            'Colonna Importo'
                            Colonna = Riga.AddCell
                            Colonna.Paddings.Vertical = 1
                            Colonna.Paddings.Horizontal = 1
                            Colonna.Width = New Siberix.Report.RelativeWidth(55)
                            text = Colonna.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                            text.Paddings.Right = 3
                            text.Style = StileRootNormal
                            ' Each printed instalment is the rate plus its VAT share. Example:
                            ' rata 400.00 and IVA 88.00 print 488.00.
                            text.AddContent(((ObjScadenza.ValoreRata + ObjScadenza.ValoreIva).ToString("N" & NumeroDecimaliValori)))

                        Next


                    End If

                End If

                ' Shown only when the invoice currency differs from the company currency. The
                ' grand total is divided by Cambio. Example: Totale 1000.00, TotaleImposte 220.00,
                ' vaScontoPag 20.00 and Cambio 1.2 give 1200.00 / 1.2 = 1000.00 in company
                ' currency. TotRitenuta is not subtracted here, while the grand total in
                ' StampaCellaTotale does subtract it.
                If TestataFattura.Valuta <> Login.ValutaAzienda Then
                    Riga = Tabella.AddRow
                    Colonna = Riga.AddCell
                    Colonna.Paddings.Vertical = 1
                    Colonna.Paddings.Horizontal = 1
                    ' The currency rows use widths 25/75 for the converted total and 60/40 for the
                    ' exchange rate.
                    Colonna.Width = New Siberix.Report.RelativeWidth(25)

                    text = Colonna.AddText
                    text.Style = StileRootNormal
                    If Language.ContainsKey("totale") Then
                        text.AddContent(Language("totale"))
                    Else
                        ' Label key "totale", without the best_ prefix used elsewhere.
                        text.AddContent("totale")
                    End If

                    Colonna = Riga.AddCell
                    Colonna.Paddings.Vertical = 1
                    Colonna.Paddings.Horizontal = 1
                    Colonna.Width = New Siberix.Report.RelativeWidth(75)
                    text = Colonna.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Paddings.Right = 3
                    text.Style = StileRootNormal
                    ' A Cambio of zero makes this conversion fail. The catch at the end of this
                    ' method then also skips the VAT and totals cells that follow.
                    text.AddContent(Login.ValutaAzienda & " " &
                                    Decimal.Parse((TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag) / TestataFattura.Cambio).ToString("N" & NumeroDecimaliValori))

                    Riga = Tabella.AddRow
                    Colonna = Riga.AddCell
                    Colonna.Paddings.Vertical = 1
                    Colonna.Paddings.Horizontal = 1
                    Colonna.Width = New Siberix.Report.RelativeWidth(60)

                    text = Colonna.AddText
                    text.Style = StileRootNormal
                    If Language.ContainsKey("cambio") Then
                        text.AddContent(Language("cambio"))
                    Else
                        text.AddContent("cambio")

                    End If

                    Colonna = Riga.AddCell
                    Colonna.Paddings.Vertical = 1
                    Colonna.Paddings.Horizontal = 1
                    Colonna.Width = New Siberix.Report.RelativeWidth(40)
                    text = Colonna.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Paddings.Right = 3
                    text.Style = StileRootNormal
                    ' Cambio is printed with its default ToString form, not with the value decimal
                    ' count.
                    text.AddContent(TestataFattura.Cambio.ToString)

                End If

            End If


            '2° Colonna'
            cell = Row.AddCell
            ' The VAT box is the second cell of the third footer row.
            Call StampaCellaIva(DBData, cell, TestataFattura)

            ' A key that is zero or negative gets empty placeholder cells instead of totals.
            ' GeneraStampa never gets here with such a key, since it stops earlier.
            If (TestataFattura.Chiave > 0) Then
                '3° Colonna
                cell = Row.AddCell
                ' The totals box is the third cell of that row.
                Call StampaCellaTotale(cell, TestataFattura)
            Else
                '3° Colonna
                cell = Row.AddCell
                ' Placeholders keep the row's shape: a 10-wide and a 15-wide cell, each holding a
                ' space.
                cell.Width = New Siberix.Report.RelativeWidth(10)
                cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                cell.Paddings.Vertical = 3
                cell.Paddings.Horizontal = 3
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = StileRoot
                text.AddContent(" ")

                '4° Colonna
                cell = Row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(15)
                cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                cell.Paddings.Vertical = 3
                cell.Paddings.Horizontal = 3
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                text.Style = StileRoot
                text.AddContent(" ")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Prints a line's reference and, when the date is valid, its date. A blank reference still
    ''' prints the label followed by ": ".
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal Riga As PWKernel.FunzioniFattureVendita.RigaFattura)

        ' A failure is logged and leaves out this reference row only.
        Try

            Dim StileRiferimenti As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' Bold italic, matching the delivery-note and order headings.
            StileRiferimenti.Font.Bold = True

            'Riferimenti'
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(100)
            Cell.Paddings.Top = 3
            Cell.Paddings.Bottom = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Text As Siberix.Report.Text.IText = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRiferimenti
            Dim RiferimentoConferma As String = ""
            If Language.ContainsKey("best_riferimenti") Then
                ' A translated label gets three leading spaces; a missing key prints
                ' "best_riferimenti" without them.
                RiferimentoConferma = "   " & Language("best_riferimenti")
            Else
                RiferimentoConferma = "best_riferimenti"
            End If
            RiferimentoConferma &= ": "

            If (Riga.Riferimenti & "").Trim <> "" Then
                RiferimentoConferma &= Riga.Riferimenti
                RiferimentoConferma &= " " 'data riferimento'
                If Utility.IsDate(Riga.DataRiferimenti) Then
                    If Language.ContainsKey("best_del") Then
                        RiferimentoConferma &= Language("best_del")
                    Else
                        RiferimentoConferma &= "best_del"
                    End If
                    ' Example: reference "PO-7" with date 20210115 prints "   <riferimenti>: PO-7
                    ' <del> 15/01/2021".
                    RiferimentoConferma &= " " & DateTime.ParseExact(Riga.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            End If
            Text.AddContent(RiferimentoConferma)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Prints lines merged by product, price, VAT and discount, as returned by
    ''' RicalcolaRigheConRaggruppamento. Notes and deposits are handled as in the ungrouped layout.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_AssociaRigheUguali(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable)

        ' A failure is logged and drops whatever is left: lines, bottom notes or deposits.
        Try

            ' One 7pt style for notes and deposits in this layout, against 8pt in the ungrouped
            ' one.
            Dim StileRiga As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)

            Dim Row As Siberix.Report.Table.IRow = Nothing
            Dim Cell As Siberix.Report.Table.ICell = Nothing
            Dim Text As Siberix.Report.Text.IText = Nothing

            'note where fatt = true'
            Dim Note As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.AsArray, PWKernel.FunzioniCommenti.NoteDaRecuperare.NoteTestata)
            For Each Nota As PWKernel.FunzioniCommenti.Nota In Note
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(100)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileRiga
                    Text.AddContent(Nota.Nota)
                End If
            Next

            ' Lines come already sorted by product, price, VAT and discount, and
            ' RicalcolaRigheConRaggruppamento then merges them.
            Dim Righe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVenditaOrdinatePerProdottoPrezzoIvaSconto(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.AsArray, "")
            ' A Nothing result throws. The catch then drops the lines, the bottom notes and the
            ' deposits.
            Righe = FunzioniFattureVendita.RicalcolaRigheConRaggruppamento(Righe, TestataFattura)
            If Righe Is Nothing Then
                Throw New Exception("er_RicalcolaRigheConRaggruppamento")
            End If

            ' This layout prints no delivery-note, order or reference headings and no
            ' original-invoice or delivery-note reference rows, only merged lines, notes and
            ' deposits.
            For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In Righe
                ' Rows with a key of zero or less are not printed.
                If Riga.Chiave > 0 Then
                    ' StampaRigaProdotto prints and sums each row and catches its own errors, so
                    ' one failing row does not stop the others.
                    Me.StampaRigaProdotto(DBData, Table, TestataFattura, Riga, ElencoImponibili)
                End If
            Next

            'Note Fondo Carta FT'
            For Each Nota As PWKernel.FunzioniCommenti.Nota In Note
                ' Same FONDO filter as the ungrouped layout.
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(100)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileRiga
                    Text.AddContent(Nota.Nota)
                End If
            Next


            'aggiunta Visualizzaggio acconto'
            Dim SQL As String
            ' Same deposit query and wording as the ungrouped layout.
            SQL = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            Dim Comando As New Odbc.OdbcCommand(SQL, DBData)
            Dim AdapterTable As New Odbc.OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            AdapterTable.Fill(Tabella)


            For Each ObjRigaAcconto In Tabella.Rows
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(100)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StileRiga
                ' Same format as the ungrouped deposit rows, in the smaller style.
                Text.AddContent("Già pagato con acconto in data " & DateTime.ParseExact(ObjRigaAcconto("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(ObjRigaAcconto("VALORE")).ToString("N" & NumeroDecimaliValori))
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Two rows match only when product, price, VAT code, ScontoNC, all nine discounts, row type
    ''' and gift flag are all equal. On an exception it returns False, so those rows are not treated
    ''' as equal.
    ''' </summary>
    Private Function ProdottoUgualeAlPrecedente(ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, ByVal OldRigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura) As Boolean

        Try

            ' The checks run in the order listed, and the first difference returns False without
            ' testing the rest.
            If RigaFattura.Prodotto <> OldRigaFattura.Prodotto Then
                Return False
            ElseIf RigaFattura.Prezzo <> OldRigaFattura.Prezzo Then
                Return False
            ElseIf RigaFattura.CodiceIva <> OldRigaFattura.CodiceIva Then
                Return False
            ElseIf RigaFattura.ScontoNC <> OldRigaFattura.ScontoNC Then
                Return False
            ElseIf RigaFattura.Sconto1 <> OldRigaFattura.Sconto1 Then
                Return False
            ElseIf RigaFattura.Sconto2 <> OldRigaFattura.Sconto2 Then
                Return False
            ElseIf RigaFattura.Sconto3 <> OldRigaFattura.Sconto3 Then
                Return False
            ElseIf RigaFattura.Sconto4 <> OldRigaFattura.Sconto4 Then
                Return False
            ElseIf RigaFattura.Sconto5 <> OldRigaFattura.Sconto5 Then
                Return False
            ElseIf RigaFattura.Sconto6 <> OldRigaFattura.Sconto6 Then
                Return False
            ElseIf RigaFattura.Sconto7 <> OldRigaFattura.Sconto7 Then
                Return False
            ElseIf RigaFattura.Sconto8 <> OldRigaFattura.Sconto8 Then
                Return False
            ElseIf RigaFattura.Sconto9 <> OldRigaFattura.Sconto9 Then
                Return False
            ElseIf RigaFattura.TipoRiga <> OldRigaFattura.TipoRiga Then
                Return False
            ElseIf RigaFattura.Omaggio <> OldRigaFattura.Omaggio Then
                Return False
            Else
                ' True only when all fifteen compared fields match.
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Prints one merged row and adds its taxable base to ElencoImponibili with the same rule as
    ''' the ungrouped layout.
    ''' </summary>
    Private Sub StampaRigaProdotto(ByVal DBData As Odbc.OdbcConnection, ByVal Table As Siberix.Report.Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura, ByRef ElencoImponibili As Hashtable)

        ' A failure is logged and leaves this row partly printed. If it happens before the summing
        ' step, the row's base is missing from ElencoImponibili.
        Try

            'Stili
            Dim StileRiga As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7), Siberix.Graphics.Brushes.Black)
            ' 7pt plain and bold styles, smaller than the text of the ungrouped layout.
            Dim StileGrassetto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim Descrizione As String = ""
            ' The description is the stored DescrizioneProdotto; this layout looks up no
            ' language-specific text.
            Descrizione = RigaFattura.DescrizioneProdotto

            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            Dim Text As Siberix.Report.Text.IText = Cell.AddText

            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            ' The code is centred here, while the ungrouped layout aligns it left.
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileGrassetto

            Dim Prodotto As String = ""

            Select Case RigaFattura.TipoRiga
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaEsenteIva
                    Prodotto = RigaFattura.Prodotto

                    ' The customer reference is looked up by product, holder and invoice date.
                    ' When found, it is appended after " / ".
                    Dim Referenza As PWKernel.FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(RigaFattura.Prodotto, TestataFattura.IntestatarioOriginale, TestataFattura.DataFattura)
                    If (Referenza.CodiceReferenzaProdotto & "").Trim <> "" Then
                        ' Example: product "A100" with reference "X-9" prints "A100 / X-9" on one
                        ' line.
                        Prodotto &= " / " & Referenza.CodiceReferenzaProdotto
                    End If

                    Text.AddContent(Prodotto)
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDescrizione, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaManodopera
                    Text.AddContent(" ")
            End Select

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(35)
            Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileRiga
            Text.AddContent(Descrizione)

            ' qta'
            Cell = Row.AddCell
            ' Black right border on the quantity cell; the other cells of this row have only the
            ' dotted bottom rule.
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(7)
            Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ' Same quantity rule as the ungrouped layout.
            If RigaFattura.Quantita > 0 AndAlso (Not (RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaManodopera AndAlso RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto) OrElse (RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento)) Then
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StileRiga
                Text.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))
            End If

            ' unita di misura'
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(3)
            Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileRiga

            ' Comment rows leave the unit cell empty.
            If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                Text.AddContent(RigaFattura.UnitaMisura)
            End If

            ' prezzo '
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileRiga
            ' A zero price leaves the price cell empty.
            If RigaFattura.Prezzo <> 0 Then
                Text.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
            End If

            ' sconto '
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileRiga
            ' Here discounts are joined with ",", while the ungrouped layout uses "+".
            Dim Str As String = ""

            If RigaFattura.Sconto1 <> 0 Then
                Str &= RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
            End If

            If RigaFattura.Sconto2 <> 0 Then
                ' The If operator adds a comma only when text is already there. Example: Sconto1
                ' 10 and Sconto3 5 give "10.00%,5.00%", while Sconto2 5 alone gives "5.00%".
                Str &= If(Str = "", "", ",") & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
            End If

            If RigaFattura.Sconto3 <> 0 Then
                Str &= If(Str = "", "", ",") & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
            End If

            Text.AddContent(Str)

            ' Calcolo imposta e importo di questa riga
            ' importo'
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileRiga
            'L'importo imponibile'

            If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                ' A zero-price row leaves the amount empty in this layout, for every causale, and
                ' no InvertiImportoImposta rule applies.
                If RigaFattura.Prezzo <> 0 Then
                    If RigaFattura.Omaggio Then
                        ' The "omaggio" key is read without a ContainsKey check, so it must exist
                        ' in the dictionary. Otherwise this row stops at this cell and the
                        ' exception is logged.
                        Text.AddContent(Language("omaggio"))
                    Else
                        ' Same half-to-even display rounding as the ungrouped layout.
                        Text.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N" & NumeroDecimaliValori))
                    End If
                End If
            End If

            ' imposta '
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Borders.Bottom = New Siberix.Report.Border(New Siberix.Graphics.Pen(Siberix.Graphics.Colors.LightGray, Siberix.Graphics.DashStyle.Dot))
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileRiga
            Dim Esente As String = ""
            If (RigaFattura.CodiceIva & "").Trim <> "" Then
                ' Same ESENZIONE substitution as the ungrouped layout.
                Esente = Utility.GetCodeValue(DBData, "an_assogiva", RigaFattura.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
            End If
            If (Esente & "").ToString.Trim <> "" Then
                Text.AddContent(Esente)
            Else
                Text.AddContent(RigaFattura.CodiceIva)
            End If


            ' Same rounding as the ungrouped layout: each amount is rounded half away from zero
            ' before subtracting.
            Dim ImponibileIva As Decimal = Math.Round(RigaFattura.VaTot, 2, MidpointRounding.AwayFromZero) - Math.Round(RigaFattura.VaScontoPag, 2, MidpointRounding.AwayFromZero)

            ' Same summing condition as the ungrouped layout: non-comment rows with a non-zero
            ' price.
            If RigaFattura.Prezzo <> 0 AndAlso RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) Then
                    ' Copied out, added to and written back, since the Hashtable holds boxed
                    ' Decimals.
                    Dim PImporto As Decimal = ElencoImponibili(RigaFattura.CodiceIva)
                    PImporto += ImponibileIva
                    ElencoImponibili(RigaFattura.CodiceIva) = PImporto
                Else
                    'prima volta'
                    Dim PImponibile As New Decimal
                    PImponibile = ImponibileIva
                    ElencoImponibili.Add(RigaFattura.CodiceIva, PImponibile)
                End If
            End If

            ' The merged row's notes follow directly under it.
            PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' VAT box: one row per stored VAT code, padding rows, then the taxable and tax totals.
    ''' </summary>
    Private Sub StampaCellaIva(ByRef DBdata As Odbc.OdbcConnection, ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)

        ' A failure is logged and leaves the VAT box partly built; the caller still adds the
        ' totals box afterwards.
        Try

            Dim Stile As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileRootNormal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            ' 40-wide cell with LightGray borders on top, left and bottom.
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

            ' Nested table: a caption row with columns 50, 25, 5 and 20, then one row per code,
            ' the padding rows and the totals row.
            Dim table As Siberix.Report.Table.ITable = Cell.AddTable
            Dim row As Siberix.Report.Table.IRow = table.AddRow
            Dim c As Siberix.Report.Table.ICell
            Dim text As Siberix.Report.Text.IText


            'Titolo Iva
            c = row.AddCell
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Width = New Siberix.Report.RelativeWidth(50)

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = StileRootNormal
            If Language.ContainsKey("best_iva") Then
                text.AddContent(Language("best_iva"))
            Else
                text.AddContent("best_iva")
            End If

            'Titolo Imponibile
            c = row.AddCell
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Width = New Siberix.Report.RelativeWidth(25)

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal

            If Language.ContainsKey("best_imponibile") Then
                text.AddContent(Language("best_imponibile"))
            Else
                text.AddContent("best_imponibile")
            End If

            ' colonna muta '
            c = row.AddCell
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Width = New Siberix.Report.RelativeWidth(5)
            text = c.AddText
            text.Style = StileRootNormal
            text.AddContent(" ")

            'Titolo Imposta
            c = row.AddCell
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Width = New Siberix.Report.RelativeWidth(20)

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal
            If Language.ContainsKey("best_imposta") Then
                text.AddContent(Language("best_imposta"))
            Else
                text.AddContent("best_imposta")
            End If


            Dim Controllo As Integer
            Dim TotImponibile As Decimal
            Dim TotImposta As Decimal

            ' Counters and totals start at zero, so with no stored postings both totals print as
            ' zero in the value format.
            Controllo = 0
            TotImponibile = 0
            TotImposta = 0


            ' The VAT box figures come from the invoice's stored tax postings, not from
            ' ElencoImponibili. They are not recomputed from the printed lines.
            Dim ArrCodiceIVA As ArrayList = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBdata, TestataFattura.Chiave)

            If Not (ArrCodiceIVA Is Nothing) AndAlso ArrCodiceIVA.Count > 0 Then

                For Each CodIVA As PWKernel.FunzioniFattureVendita.CoGeImposteFat In ArrCodiceIVA

                    ' Counts the printed VAT rows for the padding rule below.
                    Controllo = Controllo + 1

                    row = table.AddRow

                    'Elenco Codice IVA'
                    c = row.AddCell
                    c.Paddings.Vertical = 1
                    c.Paddings.Horizontal = 1
                    c.Width = New Siberix.Report.RelativeWidth(50)

                    text = c.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = StileRootNormal
                    ' The description is "code - DESCRIZIONE", built the same way as PCodIva in
                    ' the footer.
                    text.AddContent(CodIVA.CodIva & " - " & Utility.GetCodeValue(DBdata, "an_assogiva", CodIVA.CodIva, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")

                    'Elenco Imponibile'
                    c = row.AddCell
                    c.Paddings.Vertical = 1
                    c.Paddings.Horizontal = 1
                    c.Width = New Siberix.Report.RelativeWidth(25)

                    text = c.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Style = StileRootNormal
                    text.AddContent(CodIVA.Importo.ToString("N" & NumeroDecimaliValori))
                    ' The taxable total is the sum of the stored per-code amounts.
                    TotImponibile = TotImponibile + CodIVA.Importo

                    ' colonna muta '
                    c = row.AddCell
                    c.Paddings.Vertical = 1
                    c.Paddings.Horizontal = 1
                    c.Width = New Siberix.Report.RelativeWidth(5)
                    text = c.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = StileRootNormal
                    text.AddContent(" ")

                    'Elenco Imposta'
                    c = row.AddCell
                    c.Paddings.Vertical = 1
                    c.Paddings.Horizontal = 1
                    c.Width = New Siberix.Report.RelativeWidth(20)

                    text = c.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Style = StileRootNormal
                    text.AddContent(CodIVA.Imposta.ToString("N" & NumeroDecimaliValori))
                    ' The tax total is the sum of the stored per-code taxes.
                    TotImposta = TotImposta + CodIVA.Imposta

                Next

            End If

            ' With fewer than three VAT rows, 4 − Controllo blank rows are added: none printed
            ' gives 4, one gives 3, two give 2. This pushes the totals row down. With three or
            ' more VAT rows there is no padding.
            If Controllo < 3 Then
                For i As Integer = Controllo To 3

                    row = table.AddRow

                    'Riga vuota'
                    c = row.AddCell
                    c.Paddings.Vertical = 1
                    c.Paddings.Horizontal = 1
                    ' Each padding row is a single full-width cell holding a space.
                    c.Width = New Siberix.Report.RelativeWidth(100)

                    text = c.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = StileRootNormal
                    text.AddContent(" ")

                Next
            End If

            'Totale '
            'Imponibile'
            row = table.AddRow
            c = row.AddCell
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Width = New Siberix.Report.RelativeWidth(50)
            ' The totals row is aligned to the bottom of its cells.
            c.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            text.Style = StileRootNormal
            If Language.ContainsKey("best_totale") Then
                text.AddContent(Language("best_totale"))
            Else
                text.AddContent("best_totale")
            End If

            c = row.AddCell
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Width = New Siberix.Report.RelativeWidth(25)
            c.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            ' A LightGray top border rules off the taxable total; the tax total gets the same
            ' border.
            c.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal
            text.AddContent(TotImponibile.ToString("N" & NumeroDecimaliValori))

            ' colonna muta '
            c = row.AddCell
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Width = New Siberix.Report.RelativeWidth(5)
            c.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = StileRootNormal
            text.AddContent(" ")

            'Imposta'
            c = row.AddCell
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Width = New Siberix.Report.RelativeWidth(20)
            c.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            c.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            text.Style = StileRootNormal
            text.AddContent(TotImposta.ToString("N" & NumeroDecimaliValori))

        Catch ex As Exception
            ' Logged with the fixed user "PWNET" rather than Login.Utente.
            Utility.LogRecord(ex, "PWNET")
        End Try

    End Sub

    ''' <summary>
    ''' Totals box: taxable, discount, net, tax, withholding when non-zero, and the grand total,
    ''' each labelled with the invoice currency code.
    ''' </summary>
    Private Sub StampaCellaTotale(ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)

        ' A failure is logged and leaves the totals box partly built.
        Try

            Dim StileRoot As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileRootNormal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9), Siberix.Graphics.Brushes.Black)
            ' 35-wide box framed on all sides.
            Cell.Width = New Siberix.Report.RelativeWidth(35)
            Cell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim table As Siberix.Report.Table.ITable = Cell.AddTable
            Dim row As Siberix.Report.Table.IRow = table.AddRow
            Dim c As Siberix.Report.Table.ICell
            Dim text As Siberix.Report.Text.IText

            'Imponibile'
            c = row.AddCell
            ' Every row of this box has three cells: label 50, currency code 15, amount 40.
            c.Width = New Siberix.Report.RelativeWidth(50)
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = StileRootNormal
            If Language.ContainsKey("best_totaleimponibile") Then
                text.AddContent(Language("best_totaleimponibile"))
            Else
                text.AddContent("best_totaleimponibile")
            End If
            ' ": " is appended as separate content after the label.
            text.AddContent(": ")

            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(15)
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal
            ' The box shows the invoice's Valuta code, not the symbol used in the price caption.
            text.AddContent(TestataFattura.Valuta)


            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(40)
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top


            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal
            ' The taxable total is TestataFattura.Totale in the value format.
            text.AddContent(Decimal.Parse(TestataFattura.Totale).ToString("N" & NumeroDecimaliValori))

            'Sconto'
            row = table.AddRow
            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(50)
            c.Paddings.Vertical = 3
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = StileRootNormal
            If Language.ContainsKey("best_scontototale") Then
                text.AddContent(Language("best_scontototale"))
            Else
                text.AddContent("best_scontototale")
            End If

            ' A zero payment discount prints only the label, with no percentage.
            If TestataFattura.ScontoPagamento <> 0 Then
                ' The percentage is shown with no decimals, so a fractional rate appears rounded
                ' to a whole number.
                text.AddContent(" " & TestataFattura.ScontoPagamento.ToString("N0") & "%")
            End If

            text.AddContent(": ")

            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(15)
            c.Paddings.Vertical = 3
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal
            text.AddContent(TestataFattura.Valuta)


            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(40)
            c.Paddings.Vertical = 3
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal
            ' The discount is shown with a fixed leading minus, so vaScontoPag is printed as a
            ' positive value being taken off.
            text.AddContent("-" + Decimal.Parse(TestataFattura.vaScontoPag).ToString("N" & NumeroDecimaliValori))

            'Totale Netto'
            row = table.AddRow
            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(50)
            c.Paddings.Vertical = 3
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = StileRootNormal
            If Language.ContainsKey("best_totalenetto") Then
                text.AddContent(Language("best_totalenetto"))
            Else
                text.AddContent("best_totalenetto")
            End If
            text.AddContent(": ")

            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(15)
            c.Paddings.Vertical = 3
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal
            text.AddContent(TestataFattura.Valuta)


            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(40)
            c.Paddings.Vertical = 3
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal
            ' Net = Totale − vaScontoPag, for example 1000.00 − 20.00 = 980.00. Tax is added only
            ' in the final total.
            text.AddContent((TestataFattura.Totale - TestataFattura.vaScontoPag).ToString("N" & NumeroDecimaliValori))

            'Totale Imposta'
            row = table.AddRow
            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(50)
            c.Paddings.Vertical = 3
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = StileRootNormal
            If Language.ContainsKey("best_totaleimposta") Then
                text.AddContent(Language("best_totaleimposta"))
            Else
                text.AddContent("best_totaleimposta")
            End If
            text.AddContent(": ")

            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(15)
            c.Paddings.Vertical = 3
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal
            text.AddContent(TestataFattura.Valuta)

            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(40)
            c.Paddings.Vertical = 3
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Top

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRootNormal
            ' The tax shown is the stored TotaleImposte, not the TotImpIva computed in the footer.
            text.AddContent(Decimal.Parse(TestataFattura.TotaleImposte).ToString("N" & NumeroDecimaliValori))

            'Totale Ritenute'
            If TestataFattura.TotRitenuta <> 0 Then
                row = table.AddRow
                c = row.AddCell
                c.Width = New Siberix.Report.RelativeWidth(50)
                c.Paddings.Vertical = 3
                c.Paddings.Horizontal = 1
                c.Alignment.Vertical = Siberix.Report.Alignment.Top

                text = c.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                text.Style = StileRootNormal
                If Language.ContainsKey("best_totaleritenute") Then
                    text.AddContent(Language("best_totaleritenute"))
                Else
                    text.AddContent("best_totaleritenute")
                End If
                text.AddContent(": ")

                c = row.AddCell
                c.Width = New Siberix.Report.RelativeWidth(15)
                c.Paddings.Vertical = 3
                c.Paddings.Horizontal = 1
                c.Alignment.Vertical = Siberix.Report.Alignment.Top

                text = c.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = StileRootNormal
                text.AddContent(TestataFattura.Valuta)

                c = row.AddCell
                c.Width = New Siberix.Report.RelativeWidth(40)
                c.Paddings.Vertical = 3
                c.Paddings.Horizontal = 1
                c.Alignment.Vertical = Siberix.Report.Alignment.Top

                text = c.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = StileRootNormal
                ' The withholding is printed as stored, with no sign added.
                text.AddContent(TestataFattura.TotRitenuta.ToString("N" & NumeroDecimaliValori))
            End If

            ' A blank row separates the itemised amounts from the grand total.
            row = table.AddRow
            c = row.AddCell
            text = c.AddText
            text.Style = StileRootNormal
            text.AddContent(" ")


            row = table.AddRow
            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(50)
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            ' The grand total row uses the 9pt bold style.
            text.Style = StileRoot
            If Language.ContainsKey("best_totale") Then
                text.AddContent(Language("best_totale"))
            Else
                text.AddContent("best_totale")
            End If
            text.AddContent(": ")

            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(15)
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = StileRoot
            text.AddContent(TestataFattura.Valuta)

            c = row.AddCell
            c.Width = New Siberix.Report.RelativeWidth(40)
            c.Paddings.Vertical = 1
            c.Paddings.Horizontal = 1
            c.Alignment.Vertical = Siberix.Report.Alignment.Bottom


            text = c.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            text.Style = StileRoot
            ' Grand total = Totale + TotaleImposte − vaScontoPag − TotRitenuta. Example: 1000.00 +
            ' 220.00 − 20.00 − 40.00 = 1160.00. The withholding is always subtracted; when it is
            ' zero, only its own row is left out.
            text.AddContent(Decimal.Parse(TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag - TestataFattura.TotRitenuta).ToString("N" & NumeroDecimaliValori))

        Catch ex As Exception
            ' Logged with the fixed user "PWNET", as in the VAT box.
            Utility.LogRecord(ex, "PWNET")
        End Try

    End Sub

#End Region

#End Region

#Region "Structure"

    ''' <summary>
    ''' Description, taxable base and tax for one VAT code.
    ''' </summary>
    Private Structure DescIvaImponibileImposto
        ''' <summary>
        ''' Desc holds "code - description", as built in PDF_Footer_Dati.
        ''' </summary>
        Dim Desc As String
        Dim Imponibile As Decimal
        Dim Imposta As Decimal
    End Structure

#End Region


End Class
