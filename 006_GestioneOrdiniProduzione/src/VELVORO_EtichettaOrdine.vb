' Builds a one-page landscape A4 label as a PDF in the generic output folder, using Siberix for
' the layout and OnBarcode for the linear barcodes. The three GeneraReportPDF_VELVORO overloads
' run as a chain. The first opens the two ODBC connections from the login. The second turns
' numeric keys into loaded records and picks the product. The third names the file, chooses the
' dictionary language, adds the footer and data, and publishes. The Language field set by the
' third overload must be in place before GeneraReportPDF_Dati reads it, and each public step
' catches and logs its own exceptions, so callers never see one.
Imports System.Web
Imports System.Math
Imports System
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Drawing
Imports System.Data
Imports System.Data.Odbc

Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.CodeDataMatrix
Imports Siberix.Report.Ean
Imports Siberix.Graphics
Imports System.Globalization

''' <summary>
''' Holds one login and one kernel helper per business area. All of them are created in the
''' constructor and reused for every label built through the same instance, so one instance serves
''' one user and company context.
''' </summary>
Public Class VELVORO_EtichettaOrdine
    ''' <summary>
    ''' Kept for the lifetime of the instance. The connection strings, the company code tested in
    ''' the layout, the company parameters and the user name written with every logged exception are
    ''' all read from it.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Translation dictionary for the label captions. It is replaced on every run of the third
    ''' overload before the data section is built, so it always matches the last label's customer. A
    ''' caption key missing from it is printed as the key itself.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Each helper wraps the database lookups for one area: production, sales, products, quality
    ''' lots, elements, company data, supplier deliveries, subcontract and purchase orders.
    ''' </summary>
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniOrdiniVendita As PWKernel.FunzioniOrdiniVendita
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniControlloQualita As PWKernel.FunzioniControlloQualita
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Private FunzioniDDTFornitore As PWKernel.FunzioniDDTFornitore
    Private FunzioniOrdiniContoLavoro As PWKernel.FunzioniOrdiniContoLavoro
    Private FunzioniOrdiniAcquisto As PWKernel.FunzioniOrdiniAcquisto

#Region "Constructor"
    ''' <summary>
    ''' Every helper receives the same login, so every lookup made while building one label runs
    ''' under the same user and company. The helpers are built eagerly even though a given label
    ''' uses only some of them.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
        FunzioniDDTFornitore = New PWKernel.FunzioniDDTFornitore(Login)
        FunzioniOrdiniContoLavoro = New PWKernel.FunzioniOrdiniContoLavoro(Login)
        FunzioniOrdiniAcquisto = New PWKernel.FunzioniOrdiniAcquisto(Login)
    End Sub
#End Region

#Region "Method"

    ''' <summary>
    ''' Crea il report delle etichette logistica VELVORO
    ''' Solo come overload
    ''' </summary>
    ''' <param name="IndirizzoDictionary">indirizzo del file di dizionario delle traduzioni da recuperare</param>
    ''' <param name="IndirizzoFile">Imposterà l'indirizzo del file prodotto</param>
    ''' <remarks></remarks>
    Public Sub GeneraReportPDF_VELVORO(ByVal IndirizzoDictionary As String, ByRef IndirizzoFile As String, ByVal KOrdineProd As Integer, ByVal KVersamento As Integer, ByVal KeysRowDDTFor As String, ByVal KRowOrdTer As Integer, ByVal KRowOrdAcq As Integer, ByVal CodProdotto As String, ByVal QtaToPrint As Decimal, ByVal NumEtich As Integer, ByVal KLotto As Integer, ByVal PalletID As String, ByVal UsaFittizio As Boolean, ByVal Provenienza As String)
        ' setto gli oggetti per la connessione ai database
        Dim DBSys As New OdbcConnection
        ' DBSys serves the company and company-header lookups, and DBData serves every order, lot,
        ' product, reference and packaging query. Both are opened here and handed to the
        ' operational overload, which never opens or closes them itself.
        Dim DBData As New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            ' DBSys is opened first, so a failure here skips DBData entirely. The Finally block
            ' checks each state separately, so it closes only the connections that were actually
            ' opened.
            DBSys.Open()

            DBData.ConnectionString = Login.DBAziendaString
            ' Once both connections are open, the call below passes a null CodProdotto as an empty
            ' trimmed string. The next overload then falls back to the product of whichever record
            ' it loads.
            DBData.Open()

            ' richiamo la funzione che popola il report
            GeneraReportPDF_VELVORO(DBData, DBSys, IndirizzoDictionary, IndirizzoFile, KOrdineProd, KVersamento, KeysRowDDTFor, KRowOrdTer, KRowOrdAcq, (If(CodProdotto, "")).Trim(), QtaToPrint, NumEtich, KLotto, PalletID, UsaFittizio, Provenienza)
            ' chiudo la connessione per sicurezza
            DBSys.Close()
            DBData.Close()
        Catch ex As Exception
            ' Any failure, including one to open either connection, is only logged with the
            ' current user. IndirizzoFile keeps whatever value it already had, which may be a path
            ' set by the inner overloads for a file that was never published.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' chiudo la connessione
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            ' These checks also run after a successful call, where both connections were already
            ' closed above, so nothing more happens then.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Crea il report delle etichette logistica VELVORO
    ''' Solo parte operativa
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBSys"></param>
    ''' <param name="IndirizzoDictionary">indirizzo del file di dizionario delle traduzioni da recuperare</param>
    ''' <param name="IndirizzoFile">Imposterà l'indirizzo del file prodotto</param>
    ''' <remarks></remarks>
    Public Sub GeneraReportPDF_VELVORO(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal IndirizzoDictionary As String, ByRef IndirizzoFile As String, ByVal KOrdineProd As Integer, ByVal KVersamento As Integer, ByVal KeysRowDDTFor As String, ByVal KRowOrdTer As Integer, ByVal KRowOrdAcq As Integer, ByVal CodProdotto As String, ByVal QtaToPrint As Decimal, ByVal NumEtich As Integer, ByVal KLotto As Integer, ByVal PalletID As String, ByVal UsaFittizio As Boolean, ByVal Provenienza As String)
        ' Each record is loaded only when its key is positive. A positive key that finds nothing
        ' raises an exception whose message is an er_ prefix plus the key; the Catch below logs
        ' it, and no label is produced. Later code tests Chiave > 0 on each of these objects to
        ' tell a loaded record from the one created here.
        Try
            Dim ObjOrdineProd As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            Dim ObjVersamento As New PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione
            Dim ObjProdotto As New PWKernel.FunzioniProdotti.Prodotto
            Dim ObjRigaDDTFor As New PWKernel.FunzioniDDTFornitore.RigaDDT
            Dim ObjRowDDTTer As New PWKernel.FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro
            Dim ObjRowOrdAcq As New PWKernel.FunzioniOrdiniAcquisto.RigaOrdineAcquisto

            If If(KeysRowDDTFor, "").Trim <> "" Then
                ObjRigaDDTFor = FunzioniDDTFornitore.RecuperaRigaDDTFornitore(DBData, CInt(If(KeysRowDDTFor, "").Trim().Split(","c)(0)), True, Nothing)
                If Not ObjRigaDDTFor.Chiave > 0 Then
                    Throw New Exception("er_RecuperaRigaDDTFornitore_" & If(KeysRowDDTFor, "").Trim().Split(","c)(0))
                End If
            End If
            ' carico l'oggetto ordine di produzione
            If KOrdineProd > 0 Then
                ObjOrdineProd = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, KOrdineProd, True, Nothing)
                If Not ObjOrdineProd.Chiave > 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineProduzione_" & KOrdineProd)
                End If
            End If
            ' carico il versamento in oggetto
            If KVersamento > 0 Then
                ' A versamento loaded here later supplies the program key that leads to the plant
                ' cell, the week shown in the week cell and the time printed in the last row.
                ObjVersamento = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(DBData, KVersamento)
                If Not ObjVersamento.Chiave > 0 Then
                    Throw New Exception("er_RecuperaVersamentoProduzione_" & KVersamento)
                End If
            End If
            If KRowOrdTer > 0 Then
                ObjRowDDTTer = FunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBData, KRowOrdTer, False, True, Nothing)
                If Not ObjRowDDTTer.Chiave > 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & KRowOrdTer)
                End If
            End If
            If KRowOrdAcq > 0 Then
                ObjRowOrdAcq = FunzioniOrdiniAcquisto.RecuperaRigaOrdineAcquisto(DBData, KRowOrdAcq, True, Nothing)
                If Not ObjRowOrdAcq.Chiave > 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & KRowOrdAcq)
                End If
            End If
            ' carico il prodotto in oggetto
            If If(CodProdotto, "").Trim <> "" Then
                ObjProdotto = FunzioniProdotti.PrelevaProdotto(DBData, If(CodProdotto, "").Trim, False, False)
                ' PrelevaProdotto counts as a miss when the returned Codice is blank, not when a
                ' key is missing. An unknown code therefore raises erPrelevaProdotto_ followed by
                ' the trimmed code, and each later branch checks its result the same way.
                If If(ObjProdotto.Codice, "").Trim = "" Then
                    Throw New Exception("erPrelevaProdotto_" & If(CodProdotto, "").Trim)
                End If
            ElseIf ObjOrdineProd.Chiave > 0 AndAlso If(ObjOrdineProd.CodiceProdotto, "").Trim <> "" Then
                ObjProdotto = FunzioniProdotti.PrelevaProdotto(DBData, If(ObjOrdineProd.CodiceProdotto, "").Trim, False, False)
                If If(ObjProdotto.Codice, "").Trim = "" Then
                    Throw New Exception("erPrelevaProdotto_" & If(ObjOrdineProd.CodiceProdotto, "").Trim)
                End If
            ElseIf ObjRigaDDTFor.Chiave > 0 AndAlso If(ObjRigaDDTFor.Prodotto, "").Trim <> "" Then
                ObjProdotto = FunzioniProdotti.PrelevaProdotto(DBData, If(ObjRigaDDTFor.Prodotto, "").Trim, False, False)
                If If(ObjProdotto.Codice, "").Trim = "" Then
                    Throw New Exception("erPrelevaProdotto_" & If(ObjRigaDDTFor.Prodotto, "").Trim)
                End If
            ElseIf ObjRowDDTTer.Chiave > 0 AndAlso If(ObjRowDDTTer.Prodotto, "").Trim <> "" Then
                ObjProdotto = FunzioniProdotti.PrelevaProdotto(DBData, If(ObjRowDDTTer.Prodotto, "").Trim, False, False)
                If If(ObjProdotto.Codice, "").Trim = "" Then
                    Throw New Exception("erPrelevaProdotto_" & If(ObjRowDDTTer.Prodotto, "").Trim)
                End If
            ElseIf ObjRowOrdAcq.Chiave > 0 AndAlso If(ObjRowOrdAcq.Prodotto, "").Trim <> "" Then
                ObjProdotto = FunzioniProdotti.PrelevaProdotto(DBData, If(ObjRowOrdAcq.Prodotto, "").Trim, False, False)
                If If(ObjProdotto.Codice, "").Trim = "" Then
                    Throw New Exception("erPrelevaProdotto_" & If(ObjRowOrdAcq.Prodotto, "").Trim)
                End If
            End If

            ' richiamo la funzione che popola il report
            GeneraReportPDF_VELVORO(DBData, DBSys, IndirizzoDictionary, IndirizzoFile, ObjOrdineProd, ObjVersamento, ObjRigaDDTFor, ObjRowDDTTer, ObjRowOrdAcq, ObjProdotto, QtaToPrint, NumEtich, KLotto, PalletID, UsaFittizio, Provenienza)
        Catch ex As Exception
            ' Errors are logged here and not rethrown, so the first overload continues to its
            ' close calls as if the label had been built.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Genera il report PDF delle etichette in logistica di VELVORO
    ''' </summary>
    ''' <param name="DBData">Connessione col database dei dati</param>
    ''' <param name="DBSys">Connessione col database di sistema</param>
    ''' <param name="IndirizzoDictionary">indirizzo del file di dizionario delle traduzioni da recuperare</param>
    ''' <param name="IndirizzoFile">Imposterà l'indirizzo del file che viene generato al termine del processo di stampa</param>
    ''' <param name="ObjOrdineProd"></param>
    ''' <param name="ObjVersamento"></param>
    ''' <param name="ObjProdotto"></param>
    ''' <param name="QtaToPrint"></param>
    ''' <param name="NumEtich"></param>
    ''' <param name="KLotto"></param>
    ''' <remarks></remarks>
    Public Sub GeneraReportPDF_VELVORO(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal IndirizzoDictionary As String, ByRef IndirizzoFile As String, ByVal ObjOrdineProd As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, ByVal ObjVersamento As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione, ByVal ObjRigaDDTFor As PWKernel.FunzioniDDTFornitore.RigaDDT, ByVal ObjRowOrdTer As PWKernel.FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro, ByVal ObjRigaOrdAcq As PWKernel.FunzioniOrdiniAcquisto.RigaOrdineAcquisto, ByVal ObjProdotto As PWKernel.FunzioniProdotti.Prodotto, ByVal QtaToPrint As Decimal, ByVal NumEtich As Integer, ByVal KLotto As Integer, ByVal PalletID As String, ByVal UsaFittizio As Boolean, ByVal Provenienza As String)
        ' Builds and publishes the PDF from records that are already loaded. Sources that do not
        ' apply are expected as default objects whose Chiave is not above zero, because every
        ' later branch relies on that test to decide what to print.
        Try
            Dim NomeFile As String = ""

            ' The file name prefix shows which case built it: EO_ plus the production order number
            ' when an order is loaded, otherwise EP_ plus the product code. NumEtich and the
            ' HHmmss time are joined with no separator, so order 1234, label 2 at 14:05:09 gives
            ' EO_1234_2140509.pdf.
            If ObjOrdineProd.Chiave > 0 Then
                NomeFile = "EO_" & ObjOrdineProd.NumeroOrdine & "_" & CStr(NumEtich) & System.DateTime.Now.ToString("HHmmss") & ".pdf"
            Else
                ' Without a production order the product code names the file. If no product was
                ' resolved, the code part is simply empty and the name starts with EP__.
                NomeFile = "EP_" & ObjProdotto.Codice & "_" & CStr(NumEtich) & System.DateTime.Now.ToString("HHmmss") & ".pdf"
            End If
            ' The raw name may carry characters from order numbers or product codes, so it is
            ' passed through ValidateString for file-system names. It is then joined to the
            ' generic output folder and assigned to IndirizzoFile before any layout work, so the
            ' caller gets this path even when a later step fails. A file already at that path is
            ' deleted first, since the same order or product, label number and clock time repeat
            ' the name.
            NomeFile = Utility.ValidateString(NomeFile, MatchType.FileSystemName)

            ' definisco il tmepo come nome del file
            IndirizzoFile = Utility.CreatePath(TypePath.OutPut, "GENERIC", "", "", 0, "") & NomeFile
            ' se il file esiste lo cancello
            If System.IO.File.Exists(IndirizzoFile) Then System.IO.File.Delete(IndirizzoFile)

            ' creo l'oggetto che rappresenta il report di Siberix
            Dim ObjReport As New Report
            ' creo una sezione del report del formato che mi serve
            ' recupero la sezione del documento
            Dim Sezione As ISection = ObjReport.AddSection
            ' The whole label lives in this one section, so its page size and landscape
            ' orientation apply to every row the data method adds later.
            Sezione.PageSize = PageSizes.A4
            Sezione.PageOrientation = PageOrientation.Landscape

            ' recupero in base all'ordine di produzione l'ordine di vendita
            Dim ObjTestataOrdineVendita As New PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita
            ' The sales order header sets the dictionary language and feeds the customer
            ' reference, customer name, packaging and order cells later. For production it is
            ' looked up by the order's CodiceCommessa. For a supplier delivery line it is looked
            ' up only when CodiceCommessa contains a pipe, using the part before the first pipe,
            ' so "A12|3" looks up order A12. Any other origin keeps the empty header.
            If If(Provenienza, "").Trim = "GestioneOrdiniProduzione" Then
                ObjTestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVenditaDaNumOrdine(DBData, ObjOrdineProd.CodiceCommessa)
            ElseIf If(Provenienza, "").Trim = "GestioneDDTFornitore" Then
                If If(ObjRigaDDTFor.CodiceCommessa, "").Trim <> "" Then
                    If If(ObjRigaDDTFor.CodiceCommessa, "").Trim.Contains("|") Then
                        ObjTestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVenditaDaNumOrdine(DBData, If(ObjRigaDDTFor.CodiceCommessa, "").Trim.Split("|"c)(0))
                    End If
                End If
            End If

            ' da qui in poi posso assegnare il valore del dizionario nella lingua che mi serve
            If ObjTestataOrdineVendita.Chiave > 0 AndAlso If(ObjTestataOrdineVendita.IntestatarioOriginale, "").Trim <> "" Then
                ' The holder of the sales order is read as an element record. A holder code that
                ' finds no record stops the label with er_PrelevaAnagraficaElemento_ and the code,
                ' so a bad customer code prevents the label rather than falling back to a
                ' language.
                Dim ObjEnte As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, ObjTestataOrdineVendita.IntestatarioOriginale, Nothing, False, False, False, False, False)
                If If(ObjEnte.Codice, "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElemento_" & ObjTestataOrdineVendita.IntestatarioOriginale)
                End If
                ' A nation code of 0 counts as not set and selects Italian, just like 82. Only
                ' other nation codes switch to the English dictionary.
                If ObjEnte.Nazione <> 0 AndAlso ObjEnte.Nazione <> 82 Then 'Italia
                    Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
                Else
                    Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
                End If
            Else
                ' Without a loaded sales order, or with one that has no holder, Italian is used.
                ' English is therefore possible only for the two origins that looked up a sales
                ' order above.
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If

            ' genero il footer
            GeneraReportPDF_Footer(Sezione)
            ' aggiungo il container con le informazioni del report
            Dim Container As IContainer = Sezione.AddContainer("ContainerDati")
            ' The footer is added before the data container. GeneraReportPDF_Dati reports failure
            ' by returning False instead of throwing, so False is turned into an exception here to
            ' skip Publish.
            If GeneraReportPDF_Dati(DBData, DBSys, Container, ObjOrdineProd, ObjVersamento, ObjRigaDDTFor, ObjRowOrdTer, ObjRigaOrdAcq, ObjProdotto, QtaToPrint, NumEtich, ObjTestataOrdineVendita, KLotto, PalletID, UsaFittizio, Provenienza) = False Then
                Throw New Exception("er_GeneraReportPDF_Dati_" & ObjVersamento.Chiave)
            End If

            ' pubblico il report
            ObjReport.Publish(IndirizzoFile, FileFormat.Pdf)
        Catch ex As Exception
            ' Errors are only logged. The partly built report is dropped unpublished, while
            ' IndirizzoFile still holds the path chosen above.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Crea l'elemento footer del report
    ''' </summary>
    ''' <param name="Section">Elemento Section a cui aggiungere il footer</param>
    ''' <remarks></remarks>
    Private Sub GeneraReportPDF_Footer(ByRef Section As ISection)
        ' Page numbering belongs to the section, not to the footer content. OffsetY matches the
        ' 13-point footer height, Continue = False starts this section's numbering afresh, and
        ' SkipFirst = False numbers the first page too.
        Try
            Dim StilePiePagina As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' recupero le impstazioni di impaginazione delle pagine
            Dim Impaginazione As New PageNumbering
            ' Siberix fills {0} and {1} in this template when it renders pages. The template is
            ' fixed Italian text and does not come from the Language dictionary, so English labels
            ' still show it in Italian.
            Impaginazione.Template = "Pagina {0} di {1}"
            Impaginazione.Style = StilePiePagina
            Impaginazione.OffsetY = 13
            Impaginazione.Continue = False
            Impaginazione.SkipFirst = False
            Section.PageNumbering = Impaginazione

            ' recupero il footer della sezione
            Dim Footer As IFooter = Section.AddFooter
            ' imposto che sia visibile su tutte le pagine
            Footer.Repeat = True
            ' The footer itself holds no content. It repeats on every page and reserves 13 points
            ' at the bottom of each page.
            Footer.Height = 13
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Carica le informazioni generali del report
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBSys"></param>
    ''' <param name="Container"></param>
    ''' <remarks></remarks>
    Private Function GeneraReportPDF_Dati(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal Container As IContainer, ByVal ObjOrdineProd As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, ByVal ObjVersamento As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione, ByVal ObjRowDDtFor As PWKernel.FunzioniDDTFornitore.RigaDDT, ByVal ObjRowOrdTer As PWKernel.FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro, ByVal ObjRowOrdAcq As PWKernel.FunzioniOrdiniAcquisto.RigaOrdineAcquisto, ByVal ObjProdotto As PWKernel.FunzioniProdotti.Prodotto, ByVal QtaToPrint As Decimal, ByVal NumEtich As Integer, ByVal ObjOrdVen As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita, ByVal KLotto As Integer, ByVal PalletID As String, ByVal UsaFittizio As Boolean, ByVal Provenienza As String) As Boolean
        ' Lays out the whole label as one table whose rows are appended top to bottom. The rows
        ' are: logos and company header, description, optional customer code, product code with
        ' packaging, reference detail and quantity caption, note list and quantity value, order
        ' captions and values, operator, product barcode and its text, optional pallet block, and
        ' versamento time. Captions come from the Language field, so the caller must set it first.
        ' Any exception is logged and returned as False, leaving the container partly filled.
        Try
            ' Every style is black Arial. The 36-point bold styles carry the customer code,
            ' product code and quantity, the 30-point bold one the description and week, and the
            ' 12-point regular one the note list and barcode text.
            Dim StileTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTestoInt As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 14, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileValore As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 15, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileValorePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12), Siberix.Graphics.Brushes.Black)
            Dim StileValoreSup As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 36, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileDatiDic As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 36, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileValoreSupPiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 24), Siberix.Graphics.Brushes.Black)
            Dim StileDatSup As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 24, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTestoSup As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 26, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim StileDescrizione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 30, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            ' These three variables are reused for both nested tables built later: the packaging
            ' box and the grid for the six listed production lines.
            Dim LocationTable As Table.ITable = Nothing
            Dim LocationRow As Table.IRow = Nothing
            Dim LocationCell As Table.ICell = Nothing

            ' recupero i dati della azienda per l'intestazione
            Dim ObjAzienda As PWKernel.FunzioniPegasoWeb.StrutturaAzienda = FunzioniPegasoWeb.RecuperaAzienda(DBSys, Login.Azienda)
            If If(ObjAzienda.Codice, "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If
            ' recupero i dati della azienda per l'intestazione
            Dim ObjAziendaTestata As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPegasoWeb.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If If(ObjAziendaTestata.Codice, "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If
            ' dichiaro l'oggetto di testi
            Dim ObjReferenza As New PWKernel.FunzioniProdotti.ReferenzaProdotto
            Dim ObjLotto As New PWKernel.FunzioniControlloQualita.TestataLotto
            Dim ObjProgramma As New PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione

            ' carico il programma in oggetto
            If ObjVersamento.Chiave > 0 Then
                ' carico il programma in oggetto
                ObjProgramma = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(DBData, ObjVersamento.ChiaveProgramma)
                ' The production program is reached only through the versamento's ChiaveProgramma.
                ' It supplies the plant cell, so labels without a versamento print that cell as a
                ' space.
                If Not ObjProgramma.Chiave > 0 Then
                    Throw New Exception("er__RecuperaProgrammaProduzione_" & ObjVersamento.ChiaveProgramma)
                End If
            End If

            ' carico il lotto
            If KLotto > 0 Then
                ' carico il lotto in oggetto
                ObjLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, KLotto)
                ' KLotto is loaded here rather than by the caller. Its LottoInterno goes into both
                ' the barcode data and the lot cell, and a positive key that finds nothing stops
                ' the label.
                If Not ObjLotto.Chiave > 0 Then
                    Throw New Exception("er_RecuperaTestataLotto_" & KLotto)
                End If
            End If

            ' recupero il magazzino di prelievo da assegnare all'ordine
            Dim MagPrelievo As String = ""
            If UsaFittizio Then
                If If(ObjProdotto.MagazzinoPrelievoDefault, "").Trim <> "" Then
                    MagPrelievo = ObjProdotto.MagazzinoPrelievoDefault
                End If
            ElseIf ObjLotto.Chiave > 0 AndAlso If(ObjLotto.MagazzinoOrigine, "").Trim <> "" Then
                MagPrelievo = If(ObjLotto.MagazzinoOrigine, "").Trim
            End If
            If If(MagPrelievo, "").Trim = "" Then
                If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    MagPrelievo = CStr(Login.ParametriAziendali("MAGAZZINOPRINCIPALE"))
                End If
            End If

            ' QtaVersata stays empty unless QtaToPrint is positive. A value with a fractional part
            ' keeps two decimals and a whole value keeps none. 12.345 becomes 12.34, because
            ' Math.Round on a Decimal rounds halves to even, and 25.0 becomes 25.
            Dim QtaVersata As String = ""
            ' se ho la quantita versata e'diverso da zero
            If QtaToPrint > 0 Then
                ' se la quantita presente ha la parte decimale stampo le decimali altrimenti la quantita e' intera e la stampo senza alcuna decimale
                If QtaToPrint - System.Math.Truncate(QtaToPrint) > 0 Then
                    QtaVersata = CStr(System.Math.Round(QtaToPrint, 2))
                Else
                    QtaVersata = CStr(System.Math.Round(QtaToPrint, 0))
                End If
            End If
            ' CStr follows the current culture, so a comma decimal separator is swapped for a
            ' point here. The same string feeds the (30) part of the barcode and the large
            ' quantity cell, and a zero or negative quantity leaves both empty.
            QtaVersata = QtaVersata.Replace(",", ".")

            ' dichiaro l'elemento che mi serve per contenere i riferimenti alla commessa e ordine fornitore
            Dim Reference As New PWKernel.FunzioniCommenti.Nota
            ' Reference starts as an empty note. A loaded production order contributes its first
            ' note, whatever its text. A loaded supplier delivery line, or else a subcontract
            ' line, or else a purchase line, then replaces it with its first note whose text
            ' contains a pipe. Only the first loaded one of those three is searched, and if none
            ' of its notes has a pipe, the earlier value stays.
            If ObjOrdineProd.Chiave > 0 AndAlso ObjOrdineProd.ListaNote IsNot Nothing AndAlso ObjOrdineProd.ListaNote.Count > 0 Then
                ' The first list entry is cast to a note. An entry of any other type throws, and
                ' the label is abandoned through the Catch at the end.
                Reference = CType(ObjOrdineProd.ListaNote(0), PWKernel.FunzioniCommenti.Nota)
            End If
            If ObjRowDDtFor.Chiave > 0 Then
                If ObjRowDDtFor.ListaNote IsNot Nothing AndAlso ObjRowDDtFor.ListaNote.Count > 0 Then
                    ' The pipe-separated note text is read by position further down. Part 0 goes
                    ' to the detail cell, the remaining parts go to the list cell, and part 5 goes
                    ' to the sales order cell for the special-cased company.
                    For Each Nota As PWKernel.FunzioniCommenti.Nota In ObjRowDDtFor.ListaNote
                        If If(Nota.Nota, "").Trim <> "" AndAlso If(Nota.Nota, "").Trim.Contains("|") Then
                            Reference = Nota
                            Exit For
                        End If
                    Next
                End If
            ElseIf ObjRowOrdTer.Chiave > 0 Then
                If ObjRowOrdTer.ListaNote IsNot Nothing AndAlso ObjRowOrdTer.ListaNote.Count > 0 Then
                    For Each Nota As PWKernel.FunzioniCommenti.Nota In ObjRowOrdTer.ListaNote
                        If If(Nota.Nota, "").Trim <> "" AndAlso If(Nota.Nota, "").Trim.Contains("|") Then
                            Reference = Nota
                            Exit For
                        End If
                    Next
                End If
            ElseIf ObjRowOrdAcq.Chiave > 0 Then
                If ObjRowOrdAcq.ListaNote IsNot Nothing AndAlso ObjRowOrdAcq.ListaNote.Count > 0 Then
                    For Each Nota As PWKernel.FunzioniCommenti.Nota In ObjRowOrdAcq.ListaNote
                        If If(Nota.Nota, "").Trim <> "" AndAlso If(Nota.Nota, "").Trim.Contains("|") Then
                            Reference = Nota
                            Exit For
                        End If
                    Next
                End If
            End If

            ' geoneriamo la riga dei due codici dal barcode
            Dim CodData As String = "(240)" & ObjProdotto.Codice & "(10)" & If(ObjLotto.LottoInterno, "").Trim()
            ' The barcode content is the product code and internal lot after the literal prefixes
            ' (240) and (10), then the quantity and label number after (30) and (21). The brackets
            ' are part of the data. Product ABC, lot L7, quantity 12.34 and label 3 give
            ' (240)ABC(10)L7(30)12.34(21)3, which is also printed under the barcode.
            Dim CodVal As String = "(30)" & QtaVersata & "(21)" & NumEtich

            Dim Text As Siberix.Report.Text.IText = Nothing

            ' creo la tabella principale
            Dim Tabella As Table.ITable = Container.AddTable
            ' creo le cornici
            Tabella.Spacings.All = 5
            ' aggiungo una riga
            Dim RigaPrincipale As Table.IRow = Tabella.AddRow

            ' aggiungo la prima cella
            Dim CampoTabella As Table.ICell = RigaPrincipale.AddCell
            ' First header cell. The logo image is added only when its file exists, and it is
            ' forced into a fixed 117 by 35 box whatever the file's own proportions, so a missing
            ' file just leaves the cell empty.
            CampoTabella.Width = New RelativeWidth(20)
            ' Vertical and Horizontal set both sides of each axis first. Bottom and Left then
            ' override one side each to 5, so the order of these assignments matters.
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            CampoTabella.Paddings.Bottom = 5
            CampoTabella.Paddings.Left = 5
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Alignment.Horizontal = Alignment.Left
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            ' recupero il logo dell'azienda
            Dim NomeFileLogo As String = Utility.CreatePath(TypePath.ImgComponent, "GENERIC", "", "", 0, "") & "FentaFen.png"
            If System.IO.File.Exists(NomeFileLogo) Then
                Dim ImageLogo As New Siberix.Graphics.Image(NomeFileLogo)
                Dim ImageLogoRif As IImage = CampoTabella.AddImage(ImageLogo)
                ImageLogoRif.Width = New FixedWidth(117)
                ImageLogoRif.Height = New FixedHeight(35)
            End If

            ' creo la cella per l'intestazione del report
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(40)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Left = 5
            ' aggiungo i dati dell'azienda
            Text = CampoTabella.AddText
            Text.Style = StileTestoInt
            Text.Alignment = TextAlignment.Left
            ' The company block has three lines: the name, then address, postal code and city,
            ' then province with the nation description in brackets. The description is looked up
            ' in an_nazioni by nation code through the company-data connection string rather than
            ' the open DBData connection.
            Text.AddContent(ObjAziendaTestata.RagioneSociale & Environment.NewLine & ObjAzienda.Indirizzo & " " & ObjAzienda.Cap & " " & ObjAzienda.Citta & Environment.NewLine & ObjAzienda.Provincia & " " & "(" & Utility.GetCodeValue(Login.DBAziendaString, "an_nazioni", ObjAzienda.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "").ToString & ")")

            ' creo la cella per l'intestazione del report
            CampoTabella = RigaPrincipale.AddCell
            ' The header widths are 20+40+30+10 for most companies and 20+40+20+20 for DORROTO.
            ' Both add up to 100, and DORROTO takes width from the empty middle cell to widen the
            ' logo cell.
            If Login.Azienda <> "DORROTO" Then
                CampoTabella.Width = New RelativeWidth(30)
            Else
                CampoTabella.Width = New RelativeWidth(20)
            End If
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2

            ' aggiungo un testo vuoto
            Text = CampoTabella.AddText
            ' The third header cell holds only a space in the 24-point style, so it stays as blank
            ' room between the company text and the second logo.
            Text.Style = StileValoreSupPiccolo
            Text.Alignment = TextAlignment.Center
            Text.AddContent(" ")

            CampoTabella = RigaPrincipale.AddCell
            If Login.Azienda <> "DORROTO" Then
                CampoTabella.Width = New RelativeWidth(10)
            Else
                CampoTabella.Width = New RelativeWidth(20)
            End If
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            CampoTabella.Paddings.Bottom = 5
            CampoTabella.Paddings.Left = 5
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Alignment.Horizontal = Alignment.Left
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            ' recupero il logo dell'azienda
            If Login.Azienda <> "DORROTO" Then
                ' The second logo's file name depends on the company code. Like the first logo, it
                ' is added only when the file exists.
                NomeFileLogo = Utility.CreatePath(TypePath.ImgComponent, "GENERIC", "", "", 0, "") & "LogoVelvoro.jpg"
            Else
                NomeFileLogo = Utility.CreatePath(TypePath.ImgComponent, "GENERIC", "", "", 0, "") & "LogoAziendaNG.png"
            End If
            If System.IO.File.Exists(NomeFileLogo) Then
                Dim ImageLogo2 As New Siberix.Graphics.Image(NomeFileLogo)
                Dim ImageLogoRif2 As IImage = CampoTabella.AddImage(ImageLogo2)
                ' The logo is forced into a fixed box for each company: 70 by 55 normally and 144
                ' by 14 for DORROTO, to fit the wider last cell.
                If Login.Azienda <> "DORROTO" Then
                    ImageLogoRif2.Width = New FixedWidth(70)
                    ImageLogoRif2.Height = New FixedHeight(55)
                Else
                    ImageLogoRif2.Width = New FixedWidth(144)
                    ImageLogoRif2.Height = New FixedHeight(14)
                End If
            End If

            ' creo la seconda riga con la descrizione e codice prodotto
            RigaPrincipale = Tabella.AddRow

            ' aggiungo la prima cella
            CampoTabella = RigaPrincipale.AddCell
            ' Description row. Its first cell draws the left and bottom borders and the value cell
            ' draws the right and bottom ones, so the row forms a closed box under the header.
            CampoTabella.Paddings.Top = 5
            CampoTabella.Width = New RelativeWidth(20)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            ' aggiungo la descrizione
            Text = CampoTabella.AddText
            Text.Style = StileTesto
            Text.Alignment = TextAlignment.Left
            ' Each caption uses the dictionary entry when the key exists and otherwise prints the
            ' key itself, so a missing translation shows as descrizione instead of failing. Every
            ' caption below follows the same pattern.
            If Language.ContainsKey("descrizione") Then
                Text.AddContent(Language.Item("descrizione"))
            Else
                Text.AddContent("descrizione")
            End If

            ' aggiungo la seconda cella
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Width = New RelativeWidth(80)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            ' aggiungo la descrizione del prodotto
            Text = CampoTabella.AddText
            Text.Style = StileDescrizione
            Text.Alignment = TextAlignment.Center
            ' A blank or missing description prints a single space, so the large description cell
            ' still receives text.
            If If(ObjProdotto.Descrizione, "").Trim <> "" Then
                Text.AddContent(ObjProdotto.Descrizione)
            Else
                Text.AddContent(" ")
            End If

            ' aggiunta del codice articolo del cliente
            If If(ObjOrdVen.IntestatarioOriginale, "").Trim <> "" Then
                ' carico l'oggetto per referenza in entrata
                ObjReferenza = FunzioniProdotti.RecuperaReferenza(DBData, ObjProdotto.Codice, ObjOrdVen.IntestatarioOriginale, CInt(Date.Now.ToString("yyyyMMdd")))
                If ObjReferenza.Chiave > 0 AndAlso If(ObjReferenza.CodiceReferenzaProdotto, "").Trim() <> "" Then
                    ' This row is appended here, so when it exists it sits between the description
                    ' row and the product code row built next.
                    RigaPrincipale = Tabella.AddRow

                    ' aggiungo la prima cella
                    CampoTabella = RigaPrincipale.AddCell
                    CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                    CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                    CampoTabella.Width = New RelativeWidth(20)
                    CampoTabella.Alignment.Vertical = Alignment.Middle
                    CampoTabella.Paddings.Vertical = 1
                    CampoTabella.Paddings.Horizontal = 2
                    ' aggiungo la descrizione
                    Text = CampoTabella.AddText
                    Text.Style = StileTesto
                    Text.Alignment = TextAlignment.Left
                    If Language.ContainsKey("codiceartcliente") Then
                        Text.AddContent(Language.Item("codiceartcliente"))
                    Else
                        Text.AddContent("codiceartcliente")
                    End If

                    ' aggiungo la seconda cella
                    CampoTabella = RigaPrincipale.AddCell
                    CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    CampoTabella.Width = New RelativeWidth(80)
                    CampoTabella.Alignment.Vertical = Alignment.Middle
                    CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                    CampoTabella.Paddings.Vertical = 1
                    CampoTabella.Paddings.Horizontal = 2
                    ' aggiungo il codice articolo
                    Text = CampoTabella.AddText
                    Text.Style = StileValoreSup
                    Text.Alignment = TextAlignment.Center
                    Text.AddContent(ObjReferenza.CodiceReferenzaProdotto)
                End If
            End If

            ' Product code row: a 20-wide caption, a 60-wide code, and a 20-wide packaging box
            ' that is its own two-row table, with the caption on top and the package codes below.
            RigaPrincipale = Tabella.AddRow

            ' aggiungo la prima cella
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Width = New RelativeWidth(20)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            ' aggiungo la descrizione
            Text = CampoTabella.AddText
            Text.Style = StileTesto
            Text.Alignment = TextAlignment.Left
            If Language.ContainsKey("codelco") Then
                Text.AddContent(Language.Item("codelco"))
            Else
                Text.AddContent("codelco")
            End If

            ' aggiungo la seconda cella
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Width = New RelativeWidth(60)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            ' aggiungo il codice articolo
            Text = CampoTabella.AddText
            Text.Style = StileValoreSup
            Text.Alignment = TextAlignment.Center
            Text.AddContent(ObjProdotto.Codice)

            ' creo la cella per gli imballi
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(20)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            LocationTable = CampoTabella.AddTable
            LocationRow = LocationTable.AddRow
            LocationCell = LocationRow.AddCell
            LocationCell.Width = New RelativeWidth(100)
            LocationCell.Alignment.Vertical = Alignment.Middle
            LocationCell.Paddings.Vertical = 1
            LocationCell.Paddings.Horizontal = 2
            Text = LocationCell.AddText
            Text.Style = StileTesto
            Text.Alignment = TextAlignment.Left
            If Language.ContainsKey("imballo") Then
                Text.AddContent(Language.Item("imballo"))
            Else
                Text.AddContent("imballo")
            End If
            LocationRow = LocationTable.AddRow
            LocationCell = LocationRow.AddCell
            LocationCell.Width = New RelativeWidth(100)
            LocationCell.Alignment.Vertical = Alignment.Middle
            LocationCell.Paddings.Vertical = 1
            LocationCell.Paddings.Horizontal = 2
            Text = LocationCell.AddText
            Text.Style = StileTestoInt
            Text.Alignment = TextAlignment.Center
            ' GruppoImballi starts as one space, so the first code follows that space and later
            ' codes go on new lines: G1 and G2 print as " G1" and "G2" on two lines. A blank code
            ' still counts as an entry and adds an empty line. The source depends on Provenienza,
            ' compared exactly after trimming, and any other origin prints only the space.
            Dim GruppoImballi As String = " "
            Dim FirstImballo As Boolean = True

            If If(Provenienza, "").Trim = "GestioneOrdiniProduzione" Then
                ' For production labels, the packages are those stored on the production order
                ' itself, and they are read only when that order is loaded.
                If ObjOrdineProd.Chiave > 0 Then
                    ' recupero la lista degli imballi definiti a livello di ordine di produzione
                    Dim ListaImballi As ArrayList = FunzioniOrdiniProduzione.RecuperaImballiOrdine(DBData, ObjOrdineProd.Chiave, "")
                    ' verifico se sono presenti imballi
                    If ListaImballi IsNot Nothing AndAlso ListaImballi.Count > 0 Then
                        For Each Imballo As PWKernel.FunzioniOrdiniProduzione.ImballoOrdine In ListaImballi
                            ' verifico se sto considerando il primo imballo della lista
                            If Not FirstImballo Then
                                ' non sono al primo imballo lo aggiungo quindi a capo
                                GruppoImballi &= Environment.NewLine
                            End If
                            ' aggiungo il tipo di imballo
                            If If(Imballo.CodiceGruppoImballi, "").Trim <> "" Then
                                GruppoImballi &= Imballo.CodiceGruppoImballi
                            End If
                            ' imposto che non sono piu al primo elemento della lista
                            FirstImballo = False
                        Next
                    End If
                End If
            ElseIf If(Provenienza, "").Trim = "GestioneDDTFornitore" Then
                ' For a supplier delivery line, packages come from one row of the linked sales
                ' order. The part after the first pipe of CodiceCommessa is parsed as an Integer
                ' and matched against each row's Ordinamento, so "A12|3" takes the packages of the
                ' row with Ordinamento 3. An empty or non-numeric second part makes Integer.Parse
                ' throw, which abandons the label.
                If If(ObjRowDDtFor.CodiceCommessa, "").Trim <> "" Then
                    If If(ObjRowDDtFor.CodiceCommessa, "").Contains("|") Then
                        ' recupero gli imballi presenti a livello di riga di ordine di vendita
                        Dim ListaRigheOrd As ArrayList = FunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBData, ObjOrdVen.Chiave, "", False, Nothing, "", "", "", "", 0, 0)
                        If ListaRigheOrd IsNot Nothing AndAlso ListaRigheOrd.Count > 0 Then
                            Dim ObjRigaOrdineVen As PWKernel.FunzioniOrdiniVendita.RigaOrdine
                            For Each Riga As PWKernel.FunzioniOrdiniVendita.RigaOrdine In ListaRigheOrd
                                ' carico la riga
                                ObjRigaOrdineVen = Riga
                                ' The loop does not stop at the first match, so several rows
                                ' sharing the same Ordinamento would all add their packages to the
                                ' list.
                                If ObjRigaOrdineVen.Ordinamento = Integer.Parse(If(ObjRowDDtFor.CodiceCommessa, "").Trim.Split("|"c)(1)) Then
                                    ' vado a recuperare la lista degli imballi associati con la riga in esame
                                    Dim ListaImballi As ArrayList = FunzioniOrdiniVendita.RecuperaImballiRigaOrdine(DBData, ObjRigaOrdineVen.Chiave)
                                    If ListaImballi IsNot Nothing AndAlso ListaImballi.Count > 0 Then
                                        For Each Imballo As PWKernel.FunzioniOrdiniVendita.ImballoRigaOrdine In ListaImballi
                                            ' verifico se sto considerando il primo imballo della lista
                                            If Not FirstImballo Then
                                                ' non sono al primo imballo lo aggiungo quindi a capo
                                                GruppoImballi &= Environment.NewLine
                                            End If
                                            ' aggiungo il tipo di imballo
                                            If If(Imballo.CodiceGruppoImballi, "").Trim <> "" Then
                                                GruppoImballi &= Imballo.CodiceGruppoImballi
                                            End If
                                            ' imposto che non sono piu al primo elemento della lista
                                            FirstImballo = False
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            ElseIf If(Provenienza, "").Trim = "GestioneOrdiniContoLavoro" Then
                ' Subcontract and purchase labels read the packages stored on their own order
                ' line, and only when that line is loaded.
                If ObjRowOrdTer.Chiave > 0 Then
                    Dim ListaImballi As ArrayList = FunzioniOrdiniContoLavoro.RecuperaImballiRigaOrdine(DBData, ObjRowOrdTer.Chiave)
                    If ListaImballi IsNot Nothing AndAlso ListaImballi.Count > 0 Then
                        For Each Imballo As PWKernel.FunzioniOrdiniContoLavoro.ImballoRigaOrdine In ListaImballi
                            ' verifico se sto considerando il primo imballo della lista
                            If Not FirstImballo Then
                                ' non sono al primo imballo lo aggiungo quindi a capo
                                GruppoImballi &= Environment.NewLine
                            End If
                            ' aggiungo il tipo di imballo
                            If If(Imballo.CodiceGruppoImballi, "").Trim <> "" Then
                                GruppoImballi &= Imballo.CodiceGruppoImballi
                            End If
                            ' imposto che non sono piu al primo elemento della lista
                            FirstImballo = False
                        Next
                    End If
                End If
            ElseIf If(Provenienza, "").Trim = "GestioneOrdiniAcquisto" Then
                If ObjRowOrdAcq.Chiave > 0 Then
                    Dim ListaImballi As ArrayList = FunzioniOrdiniAcquisto.RecuperaImballiRigaOrdine(DBData, ObjRowOrdAcq.Chiave)
                    If ListaImballi IsNot Nothing AndAlso ListaImballi.Count > 0 Then
                        For Each Imballo As PWKernel.FunzioniOrdiniAcquisto.ImballoRigaOrdine In ListaImballi
                            ' verifico se sto considerando il primo imballo della lista
                            If Not FirstImballo Then
                                ' non sono al primo imballo lo aggiungo quindi a capo
                                GruppoImballi &= Environment.NewLine
                            End If
                            ' aggiungo il tipo di imballo
                            If If(Imballo.CodiceGruppoImballi, "").Trim <> "" Then
                                GruppoImballi &= Imballo.CodiceGruppoImballi
                            End If
                            ' imposto che non sono piu al primo elemento della lista
                            FirstImballo = False
                        Next
                    End If
                End If
            End If

            ' The packaging text is written once, after every source has been checked, into the
            ' text element of the box's second row.
            Text.AddContent(GruppoImballi)

            ' Reference row: a 70-wide detail cell and a 30-wide quantity caption. What the detail
            ' cell shows depends on whether a production order is loaded, on its line code and on
            ' the company code.
            RigaPrincipale = Tabella.AddRow

            ' creo la cella relativa al dettaglio del versamento sulla macchina
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Width = New RelativeWidth(70)
            CampoTabella.Alignment.Vertical = Alignment.Top
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            ' popolo la riga con il dettaglio suddiviso
            If ObjOrdineProd.Chiave > 0 Then
                ' For the six listed line codes the cell becomes a two-row grid of 50, 40 and 10
                ' wide cells. Each row holds a caption with a fixed code under it, a count caption
                ' and an empty box. These lines also skip the fixed height set on the next row's
                ' cell.
                Dim LineaProduzione As String = If(ObjOrdineProd.LineaProduzione, "").Trim()
                If (LineaProduzione = "P13") OrElse (LineaProduzione = "P23") OrElse (LineaProduzione = "P22") OrElse (LineaProduzione = "P24") OrElse (LineaProduzione = "P21") OrElse (LineaProduzione = "P29") Then
                    ' linee di asciugatura: aggiungo i codici di striscia e ripiano
                    LocationTable = CampoTabella.AddTable
                    ' creo le cornici
                    Tabella.Spacings.All = 5

                    ' The first grid row pairs the strip caption and its code with the strip-count
                    ' caption and an empty box. Its right and left borders mark off the middle
                    ' cell.
                    LocationRow = LocationTable.AddRow
                    LocationCell = LocationRow.AddCell
                    LocationCell.Width = New RelativeWidth(50)
                    LocationCell.Alignment.Vertical = Alignment.Middle
                    LocationCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    LocationCell.Paddings.Vertical = 1
                    LocationCell.Paddings.Horizontal = 2
                    Text = LocationCell.AddText
                    Text.Style = StileTestoInt
                    Text.Alignment = TextAlignment.Center
                    If Language.ContainsKey("codstriscia") Then
                        Text.AddContent(Language.Item("codstriscia") & Environment.NewLine & "13001121")
                    Else
                        Text.AddContent("codstriscia" & Environment.NewLine & "13001121")
                    End If
                    LocationCell = LocationRow.AddCell
                    LocationCell.Width = New RelativeWidth(40)
                    LocationCell.Alignment.Vertical = Alignment.Middle
                    LocationCell.Paddings.Vertical = 1
                    LocationCell.Paddings.Horizontal = 2
                    Text = LocationCell.AddText
                    Text.Style = StileTestoInt
                    Text.Alignment = TextAlignment.Center
                    If Language.ContainsKey("nstriscia") Then
                        Text.AddContent(Language.Item("nstriscia"))
                    Else
                        Text.AddContent("nstriscia")
                    End If
                    LocationCell = LocationRow.AddCell
                    LocationCell.Width = New RelativeWidth(10)
                    LocationCell.Alignment.Vertical = Alignment.Middle
                    LocationCell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                    LocationCell.Paddings.Vertical = 1
                    LocationCell.Paddings.Horizontal = 2
                    Text = LocationCell.AddText
                    Text.Style = StileTestoInt
                    Text.Alignment = TextAlignment.Center
                    Text.AddContent(" ")
                    ' The second grid row repeats the pattern for shelves. Its top and bottom
                    ' borders close the grid around all three cells.
                    LocationRow = LocationTable.AddRow
                    LocationCell = LocationRow.AddCell
                    LocationCell.Width = New RelativeWidth(50)
                    LocationCell.Alignment.Vertical = Alignment.Middle
                    LocationCell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                    LocationCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    LocationCell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                    LocationCell.Paddings.Vertical = 1
                    LocationCell.Paddings.Horizontal = 2
                    Text = LocationCell.AddText
                    Text.Style = StileTestoInt
                    Text.Alignment = TextAlignment.Center
                    If Language.ContainsKey("codripiano") Then
                        Text.AddContent(Language.Item("codripiano") & Environment.NewLine & "13001113")
                    Else
                        Text.AddContent("codripiano" & Environment.NewLine & "13001113")
                    End If
                    LocationCell = LocationRow.AddCell
                    LocationCell.Width = New RelativeWidth(40)
                    LocationCell.Alignment.Vertical = Alignment.Middle
                    LocationCell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                    LocationCell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                    LocationCell.Paddings.Vertical = 1
                    LocationCell.Paddings.Horizontal = 2
                    Text = LocationCell.AddText
                    Text.Style = StileTestoInt
                    Text.Alignment = TextAlignment.Center
                    If Language.ContainsKey("nripiani") Then
                        Text.AddContent(Language.Item("nripiani"))
                    Else
                        Text.AddContent("nripiani")
                    End If
                    LocationCell = LocationRow.AddCell
                    LocationCell.Width = New RelativeWidth(10)
                    LocationCell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                    LocationCell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                    LocationCell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                    LocationCell.Alignment.Vertical = Alignment.Middle
                    LocationCell.Paddings.Vertical = 1
                    LocationCell.Paddings.Horizontal = 2
                    Text = LocationCell.AddText
                    Text.Style = StileTestoInt
                    Text.Alignment = TextAlignment.Center
                    Text.AddContent(" ")
                ElseIf Login.Azienda = "DORROTO" Then
                    ' DORROTO shows part 0 of the Reference note in this cell. Other companies
                    ' show the customer's RAGIONE from an_enti, or a space when there is no
                    ' customer.
                    If If(Reference.Chiave, "").Trim <> "" AndAlso If(Reference.Nota, "").Trim.Split("|"c).Count > 0 Then
                        ' Part 0 of the note, the text before the first pipe, is printed in
                        ' 24-point bold, and a note with no pipe prints its whole text. When the
                        ' note has no key, only a space in the default style is added.
                        Text = CampoTabella.AddText
                        Text.Alignment = TextAlignment.Left
                        Text.Style = StileDatSup
                        Text.AddContent(If(Reference.Nota, "").Trim.Split("|"c)(0))
                    Else
                        Text = CampoTabella.AddText
                        Text.AddContent(" ")
                    End If
                Else
                    Text = CampoTabella.AddText
                    Text.Alignment = TextAlignment.Left
                    Text.Style = StileTestoSup
                    If If(ObjOrdVen.IntestatarioOriginale, "").Trim <> "" Then
                        ' The holder's name is looked up by code through the company-data
                        ' connection string. The trailing & "" turns a Nothing result into an
                        ' empty string before ToString.
                        Text.AddContent((Utility.GetCodeValue(Login.DBAziendaString, "an_enti", ObjOrdVen.IntestatarioOriginale, "CODICE", "RAGIONE", True, Nothing, "") & "").ToString())
                    Else
                        Text.AddContent(" ")
                    End If
                End If
            Else
                ' aggiungo informazioni di riferimento alla commessa e al fornitore
                If If(Provenienza, "").Trim = "GestioneDDTFornitore" Then
                    ' Without a production order, only supplier delivery labels show text here:
                    ' part 0 of the reference note. Every other origin prints a space in the
                    ' 26-point style.
                    If If(Reference.Chiave, "").Trim <> "" AndAlso If(Reference.Nota, "").Trim.Split("|"c).Count > 0 Then
                        Text = CampoTabella.AddText
                        Text.Alignment = TextAlignment.Left
                        Text.Style = StileTestoSup
                        Text.AddContent(If(Reference.Nota, "").Trim.Split("|"c)(0))
                    Else
                        Text = CampoTabella.AddText
                        Text.Alignment = TextAlignment.Left
                        Text.Style = StileTestoSup
                        Text.AddContent(" ")
                    End If
                Else
                    Text = CampoTabella.AddText
                    Text.Alignment = TextAlignment.Left
                    Text.Style = StileTestoSup
                    Text.AddContent(" ")
                End If
            End If

            ' creo la cella relativa alla quantita
            CampoTabella = RigaPrincipale.AddCell
            ' The quantity caption sits at the top of the right column. The large quantity value
            ' goes directly below it in the next row.
            CampoTabella.Width = New RelativeWidth(30)
            CampoTabella.Alignment.Vertical = Alignment.Top
            CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileTesto
            Text.Alignment = TextAlignment.Left
            If Language.ContainsKey("quantita") Then
                Text.AddContent(Language.Item("quantita"))
            Else
                Text.AddContent("quantita")
            End If

            RigaPrincipale = Tabella.AddRow

            ' creo la cella relativa al dettaglio del versamento sulla macchina
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Width = New RelativeWidth(70)
            Dim LineaProduzioneRiga As String = If(ObjOrdineProd.LineaProduzione, "").Trim()
            ' The line code is read again here even when no order is loaded. A blank code is not
            ' in the list, so the fixed relative height applies in that case.
            If Not ((LineaProduzioneRiga = "P13") OrElse (LineaProduzioneRiga = "P23") OrElse (LineaProduzioneRiga = "P22") OrElse (LineaProduzioneRiga = "P24") OrElse (LineaProduzioneRiga = "P21") OrElse (LineaProduzioneRiga = "P29")) Then
                CampoTabella.Height = New RelativeHeight(20)
            End If
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            ' popolo la riga con il dettaglio suddiviso
            If If(Provenienza, "").Trim <> "GestioneDDTFornitore" Then
                ' Outside delivery-line labels the note list is printed only for DORROTO. Other
                ' companies add no text to this cell.
                If Login.Azienda = "DORROTO" Then
                    ' The list shows every note part except part 0, one per line, and also drops
                    ' any part that equals part 5 after trimming. For A|B|C|D|E|F|G the list is B,
                    ' C, D, E and G. With five parts or fewer, the value to exclude is an empty
                    ' string, so blank parts are dropped instead: A|B||C gives B and C.
                    If If(Reference.Nota, "").Trim.Split("|"c).Count > 0 Then
                        Dim UnitTroyTitle As Integer = 0
                        Dim ListaDaRicercare As String = ""
                        Dim FirstTroy As Boolean = True
                        Dim MemoSerial As String = ""
                        If If(Reference.Nota, "").Trim.Split("|"c).Count > 5 Then
                            ' Part 5 is read only when it exists. MemoSerial then serves solely as
                            ' the value to exclude inside the loop below.
                            MemoSerial = If(Reference.Nota, "").Trim.Split("|"c)(5)
                        End If

                        For Each elemento As String In If(Reference.Nota, "").Trim.Split("|"c)
                            If Not FirstTroy Then
                                If MemoSerial.Trim <> elemento.Trim Then
                                    ' Each kept part is followed by a newline, so the printed text
                                    ' ends with an empty line.
                                    ListaDaRicercare &= elemento & System.Environment.NewLine
                                End If
                            End If
                            FirstTroy = False
                        Next

                        Text = CampoTabella.AddText
                        Text.Alignment = TextAlignment.Left
                        Text.Style = StileValorePiccolo
                        Text.AddContent(ListaDaRicercare)
                    Else
                        Text.AddContent(" ")
                    End If
                End If
            Else
                ' The filtering here is the same as in the branch above. With no reference note at
                ' all, the split yields one empty part, which is skipped as part 0, so the cell
                ' receives empty text.
                If If(Reference.Nota, "").Trim.Split("|"c).Count > 0 Then
                    Dim UnitTroyTitle As Integer = 0
                    Dim ListaDaRicercare As String = ""
                    Dim FirstTroy As Boolean = True
                    Dim MemoSerial As String = ""
                    ' This is the same split as the DORROTO branch above, but it applies to every
                    ' company when the label comes from a supplier delivery line. Part 5 is then
                    ' left out of the list and not printed anywhere else.
                    If If(Reference.Nota, "").Trim.Split("|"c).Count > 5 Then
                        MemoSerial = If(Reference.Nota, "").Trim.Split("|"c)(5)
                    End If

                    For Each elemento As String In If(Reference.Nota, "").Trim.Split("|"c)
                        If Not FirstTroy Then
                            If MemoSerial.Trim <> elemento.Trim Then
                                ListaDaRicercare &= elemento & System.Environment.NewLine
                            End If
                        End If
                        FirstTroy = False
                    Next

                    Text = CampoTabella.AddText
                    Text.Alignment = TextAlignment.Left
                    Text.Style = StileValorePiccolo
                    Text.AddContent(ListaDaRicercare)
                Else
                    Text.AddContent(" ")
                End If
            End If
            ' creo la cella con la quantita
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(30)
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Alignment.Horizontal = Alignment.Center
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileDatiDic
            Text.Alignment = TextAlignment.Center
            ' QtaVersata is printed in 36-point bold centred in both directions. It is empty when
            ' the quantity was not positive.
            Text.AddContent(QtaVersata)

            ' Caption row for the five order fields. The relative widths 25, 17, 18, 25 and 25 are
            ' matched one to one by the value row below, so changing one width means changing its
            ' partner too.
            RigaPrincipale = Tabella.AddRow

            ' creo la cella relativa all'ordine del cliente
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Width = New RelativeWidth(25)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileTesto
            Text.Alignment = TextAlignment.Left
            If Language.ContainsKey("ordinecliente") Then
                Text.AddContent(Language.Item("ordinecliente"))
            Else
                Text.AddContent("ordinecliente")
            End If

            ' aggiunta della cella per il lotto
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(17)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileTesto
            Text.Alignment = TextAlignment.Left
            If Language.ContainsKey("lotto") Then
                Text.AddContent(Language.Item("lotto"))
            Else
                Text.AddContent("lotto")
            End If

            ' creo la cella relativa al numero dell'ordine di produzione
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(18)
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileTesto
            Text.Alignment = TextAlignment.Left
            If Language.ContainsKey("numeroordinereport") Then
                Text.AddContent(Language.Item("numeroordinereport"))
            Else
                Text.AddContent("numeroordinereport")
            End If

            ' aggiunta della cella per l'impianto
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(25)
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileTesto
            Text.Alignment = TextAlignment.Left
            If Language.ContainsKey("impianto") Then
                Text.AddContent(Language.Item("impianto"))
            Else
                Text.AddContent("impianto")
            End If

            ' aggiunta della cella per la settimana progressiva
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(25)
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileTesto
            Text.Alignment = TextAlignment.Left
            If Language.ContainsKey("settimana") Then
                Text.AddContent(Language.Item("settimana"))
            Else
                Text.AddContent("settimana")
            End If

            RigaPrincipale = Tabella.AddRow

            ' creo la cella relativa al numero dell'ordine di vendita
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Width = New RelativeWidth(25)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileTestoInt
            Text.Alignment = TextAlignment.Center
            ' DORROTO prints part 5 of the note here instead of the sales order. With five parts
            ' or fewer the cell is blank.
            If Login.Azienda = "DORROTO" Then
                If If(Reference.Nota, "").Trim.Split("|"c).Count > 5 Then
                    Text.AddContent(If(Reference.Nota, "").Trim.Split("|"c)(5))
                Else
                    Text.AddContent(" ")
                End If
            Else
                ' The sales order cell stays blank unless the order is loaded, has a number, and
                ' has a DataOrdine that Utility.IsDate accepts. The date is stored as yyyyMMdd and
                ' printed as dd/MM/yyyy after the number and the word del. Parsing uses a new
                ' DateTimeFormatInfo, which is culture-independent, so the result does not depend
                ' on the server culture.
                If Not ObjOrdVen.Chiave > 0 OrElse If(ObjOrdVen.NumeroOrdine, "").Trim = "" OrElse Not Utility.IsDate(CStr(ObjOrdVen.DataOrdine)) Then
                    Text.AddContent(" ")
                Else
                    Text.AddContent(ObjOrdVen.NumeroOrdine & " del " & Date.ParseExact(CStr(ObjOrdVen.DataOrdine), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                End If
            End If

            ' creo la cella relativa ai numero lotto interno
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(17)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileTestoInt
            Text.Alignment = TextAlignment.Center
            ' The lot cell shows LottoInterno only for a loaded lot. The same value was already
            ' used in the barcode, where a missing lot leaves the (10) part empty.
            If ObjLotto.Chiave > 0 AndAlso If(ObjLotto.LottoInterno, "").Trim <> "" Then
                Text.AddContent(ObjLotto.LottoInterno)
            Else
                Text.AddContent(" ")
            End If

            ' creo la cella relativa al numero dell'ordine di produzione
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(18)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileTestoInt
            Text.Alignment = TextAlignment.Center
            ' The production order number is hidden for product, supplier delivery and subcontract
            ' labels even when an order object is loaded. Production, purchase and any unlisted
            ' origin show it when it is present.
            If If(Provenienza, "").Trim = "GestioneProdotti" OrElse If(Provenienza, "").Trim = "GestioneDDTFornitore" OrElse If(Provenienza, "").Trim = "GestioneOrdiniContoLavoro" Then
                Text.AddContent(" ")
            Else
                If ObjOrdineProd.Chiave > 0 AndAlso If(ObjOrdineProd.NumeroOrdine, "").Trim <> "" Then
                    Text.AddContent(ObjOrdineProd.NumeroOrdine)
                Else
                    Text.AddContent(" ")
                End If
            End If

            ' creo la cella per evidenziare quale impianto deve girare questo centro di produzione
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(25)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileTestoInt
            Text.Alignment = TextAlignment.Center
            If ObjProgramma.Chiave > 0 AndAlso If(ObjProgramma.Impianto, "").Trim <> "" Then
                Text.AddContent(If(ObjProgramma.Impianto, "").Trim)
            Else
                Text.AddContent(" ")
            End If

            ' creo la cella relativa al dettaglio della settimana sulla macchina
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(25)
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Alignment.Horizontal = Alignment.Center
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileDescrizione
            Text.Alignment = TextAlignment.Center
            ' Week cell: for a loaded versamento, its week number from Utility.WeekOfYear, a
            ' slash, and the last two digits of a four-digit year taken by Substring(2, 2).
            ' Without a versamento nothing is added, unlike the other cells, which print a space.
            If ObjVersamento.Chiave > 0 AndAlso Utility.IsDate(ObjVersamento.DataOra.ToString("yyyyMMdd")) Then
                Text.AddContent(Utility.WeekOfYear(ObjVersamento.DataOra).ToString() & "/" & ObjVersamento.DataOra.Year.ToString().Substring(2, 2))
            End If

            ' Full-width row holding only the operator caption, aligned to the top and framed on
            ' three sides, with the rest of the box left empty.
            RigaPrincipale = Tabella.AddRow

            ' dichiaro la cella che segnala l'operatore
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CampoTabella.Width = New RelativeWidth(100)
            CampoTabella.Alignment.Vertical = Alignment.Top
            CampoTabella.Paddings.Vertical = 1
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileTestoInt
            Text.Alignment = TextAlignment.Left
            If Language.ContainsKey("operatore") Then
                Text.AddContent(Language.Item("operatore"))
            Else
                Text.AddContent("operatore")
            End If

            RigaPrincipale = Tabella.AddRow

            ' creo la cella relativa al barcode con il codice a barre
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(100)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Alignment.Horizontal = Alignment.Center
            CampoTabella.Paddings.Top = 5
            CampoTabella.Paddings.Horizontal = 3

            ' creo il codice a barre
            Dim ObjBarCode As OnBarcode.Barcode.Linear = New OnBarcode.Barcode.Linear
            ' The product barcode is Code 128 built from CodData followed by CodVal. It is drawn
            ' to an image and forced into a fixed 560 by 80 box, so its printed size never depends
            ' on the data length; longer data only makes the bars narrower.
            ObjBarCode.Type = OnBarcode.Barcode.BarcodeType.CODE128
            ObjBarCode.Data = CodData & CodVal
            ObjBarCode.UOM = OnBarcode.Barcode.UnitOfMeasure.PIXEL
            ObjBarCode.BarcodeHeight = 3
            ObjBarCode.BarcodeWidth = 14.3
            ObjBarCode.X = 1
            ObjBarCode.Y = 90
            ' drawBarcode renders the configured barcode to an image that Siberix wraps. The pixel
            ' settings above shape that image, and its final size on the page comes from the fixed
            ' box set next.
            Dim ImageBarCode As New Siberix.Graphics.Image(ObjBarCode.drawBarcode())
            Dim ImageBarCodeRef As IImage = CampoTabella.AddImage(ImageBarCode)
            ImageBarCodeRef.Width = New FixedWidth(560)
            ImageBarCodeRef.Height = New FixedHeight(80)

            RigaPrincipale = Tabella.AddRow

            ' creo la cella con il testo del codice a barre
            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(100)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Alignment.Horizontal = Alignment.Center
            CampoTabella.Paddings.Vertical = 5
            CampoTabella.Paddings.Horizontal = 2
            Text = CampoTabella.AddText
            Text.Style = StileValorePiccolo
            Text.Alignment = TextAlignment.Center
            ' The same string is printed below the bars in 12-point text, brackets included, so it
            ' matches the encoded data exactly.
            Text.AddContent(CodData & CodVal)

            ' Pallet rows are added only for a non-blank PalletID. An empty 20-wide cell on each
            ' side centres an 80-wide box with the Code 39 extended barcode in a fixed 350 by 40
            ' area on top and the ID text below. The top border of the first row and the bottom
            ' border of the second close that box.
            If If(PalletID, "").Trim <> "" Then
                ' creo la riga per il barcode del pallet
                RigaPrincipale = Tabella.AddRow

                ' creo la cella relativa al barcode per il pallet
                CampoTabella = RigaPrincipale.AddCell
                CampoTabella.Width = New RelativeWidth(20)
                CampoTabella.Alignment.Vertical = Alignment.Middle
                CampoTabella.Alignment.Horizontal = Alignment.Center
                CampoTabella.Paddings.Vertical = 7
                CampoTabella.Paddings.Horizontal = 2
                CampoTabella.Paddings.Bottom = 5

                ' creo la cella relativa al barcode per il pallet
                CampoTabella = RigaPrincipale.AddCell
                CampoTabella.Width = New RelativeWidth(80)
                CampoTabella.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CampoTabella.Alignment.Vertical = Alignment.Middle
                CampoTabella.Alignment.Horizontal = Alignment.Center
                CampoTabella.Paddings.Vertical = 7
                CampoTabella.Paddings.Horizontal = 2
                CampoTabella.Paddings.Bottom = 5

                ' creo il codice a barre del pallet
                Dim ObjBarCodePallet As OnBarcode.Barcode.Linear = New OnBarcode.Barcode.Linear
                ObjBarCodePallet.Type = OnBarcode.Barcode.BarcodeType.CODE39EX
                ObjBarCodePallet.Data = PalletID
                ObjBarCodePallet.UOM = OnBarcode.Barcode.UnitOfMeasure.PIXEL
                ObjBarCodePallet.BarcodeHeight = 3
                ObjBarCodePallet.BarcodeWidth = 14.3
                ObjBarCodePallet.X = 1
                ObjBarCodePallet.Y = 90
                Dim ImageBarCodePallet As New Siberix.Graphics.Image(ObjBarCodePallet.drawBarcode())
                Dim ImageBarCodeRefPallet As IImage = CampoTabella.AddImage(ImageBarCodePallet)
                ImageBarCodeRefPallet.Width = New FixedWidth(350)
                ImageBarCodeRefPallet.Height = New FixedHeight(40)

                ' creo la cella relativa al barcode per il pallet
                CampoTabella = RigaPrincipale.AddCell
                CampoTabella.Width = New RelativeWidth(20)
                CampoTabella.Alignment.Vertical = Alignment.Middle
                CampoTabella.Alignment.Horizontal = Alignment.Center
                CampoTabella.Paddings.Vertical = 7
                CampoTabella.Paddings.Horizontal = 2
                CampoTabella.Paddings.Bottom = 5

                ' creo la riga per il codice del pallet
                RigaPrincipale = Tabella.AddRow

                ' creo la cella relativa al codice del pallet
                CampoTabella = RigaPrincipale.AddCell
                CampoTabella.Width = New RelativeWidth(20)
                CampoTabella.Alignment.Vertical = Alignment.Middle
                CampoTabella.Alignment.Horizontal = Alignment.Center
                CampoTabella.Paddings.Vertical = 5
                CampoTabella.Paddings.Horizontal = 2
                CampoTabella.Paddings.Bottom = 5

                ' creo la cella relativa al codice del pallet
                CampoTabella = RigaPrincipale.AddCell
                CampoTabella.Width = New RelativeWidth(80)
                CampoTabella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CampoTabella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CampoTabella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CampoTabella.Alignment.Vertical = Alignment.Middle
                CampoTabella.Alignment.Horizontal = Alignment.Center
                CampoTabella.Paddings.Vertical = 5
                CampoTabella.Paddings.Horizontal = 2
                CampoTabella.Paddings.Bottom = 5
                ' aggiungo il codice del pallet
                Text = CampoTabella.AddText
                Text.Style = StileValorePiccolo
                Text.Alignment = TextAlignment.Center
                ' The ID is printed exactly as passed, untrimmed, even though the pallet block was
                ' added on a trimmed test.
                Text.AddContent(PalletID)

                ' creo la cella relativa al codice del pallet
                CampoTabella = RigaPrincipale.AddCell
                CampoTabella.Width = New RelativeWidth(20)
                CampoTabella.Alignment.Vertical = Alignment.Middle
                CampoTabella.Alignment.Horizontal = Alignment.Center
                CampoTabella.Paddings.Vertical = 5
                CampoTabella.Paddings.Horizontal = 2
                CampoTabella.Paddings.Bottom = 5
            End If

            ' aggiungo la data del versamento
            RigaPrincipale = Tabella.AddRow

            CampoTabella = RigaPrincipale.AddCell
            CampoTabella.Width = New RelativeWidth(100)
            CampoTabella.Alignment.Vertical = Alignment.Middle
            CampoTabella.Alignment.Horizontal = Alignment.Center
            ' The top padding of 10 separates the time row from the barcode or pallet block above
            ' it.
            CampoTabella.Paddings.Top = 10
            CampoTabella.Paddings.Horizontal = 2
            CampoTabella.Paddings.Bottom = 5
            Text = CampoTabella.AddText
            Text.Style = StileTestoInt
            Text.Alignment = TextAlignment.Left
            ' The last row shows the caption, a colon and the versamento time. Labels without a
            ' versamento get a single space instead.
            If ObjVersamento.Chiave > 0 Then
                Dim MsgData As String = ""
                If Language.ContainsKey("datavers") Then
                    MsgData = Language.Item("datavers")
                Else
                    MsgData = "datavers"
                End If
                ' The versamento time is formatted directly as "dd/MM/yyyy HH:mm:ss" with the
                ' invariant culture, so the separators do not depend on the server culture.
                MsgData = MsgData & ": " & ObjVersamento.DataOra.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
                Text.AddContent(MsgData)
            Else
                Text.AddContent(" ")
            End If

            ' True tells the caller that every row was added, and only then does the caller
            ' publish the report.
            Return True

        Catch ex As Exception
            ' Any exception, such as a failed lookup, a bad note cast or a non-numeric sales row
            ' reference, is logged and returned as False. The caller turns that into
            ' er_GeneraReportPDF_Dati_ and so skips publishing.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
