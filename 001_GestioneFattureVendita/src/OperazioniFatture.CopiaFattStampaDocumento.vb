' Builds parts of the sales-invoice page inside the OperazioniFatture user control: the header of
' the copy-invoice window, the validation and execution of an invoice copy, the launch of a
' background job for the XLS report of invoice headers, the queueing of invoice documents for
' printing, and the window with the e-invoice outcome history. All methods read their input from
' Request and rely on the shared Utility, Login, Language, ListaFunzioni and ListaParametri
' members. Results reach the browser as controls or SCRIPT blocks added to Me.Controls. Failures
' are logged through Utility.LogRecord rather than rethrown.
Imports PWKernel
Imports TelnoVan.TelnoVan
Imports ControlliGrafici
Imports System.Data.Odbc
Imports System.Runtime.InteropServices

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl
    'LISTA DEI PARAMETRI PRESI DALLA QUERY STRING O DAL FORM

    'Oggetti per la gestione dell'accessi alla base dati ed al filesystem
    ''' <summary>
    ''' Oggetto xml delle tabelle di descrizione della finestra di ricerca per la copia della fattura
    ''' </summary>  
    ''' <remarks></remarks>
    Private Sub GeneraWindowCopiaFatt_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' Any exception while building the table is logged and swallowed, so the window is simply
        ' left without its header row.
        Try
            Dim tb As System.Web.UI.WebControls.Table
            Dim r As System.Web.UI.WebControls.TableRow
            Dim c As System.Web.UI.WebControls.TableCell
            Dim DivImg As System.Web.UI.HtmlControls.HtmlGenericControl
            'Imposto la tabella
            tb = New System.Web.UI.WebControls.Table
            tb.CssClass = "WhiteTable"
            tb.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            tb.CellPadding = 3
            tb.CellSpacing = 3
            'La prima riga contiene le icone delle funzioni standard e piu' altre funzioni
            r = New System.Web.UI.WebControls.TableRow
            ' The first cell has a fixed 60px width and holds only the icon DIV. The second cell
            ' holds the caption.
            c = New System.Web.UI.WebControls.TableCell
            c.Width = System.Web.UI.WebControls.Unit.Pixel(60)
            DivImg = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivImg.Attributes.Add("Class", "IconDivMedium FattureVendita")
            c.Controls.Add(DivImg)
            r.Cells.Add(c)
            c = New System.Web.UI.WebControls.TableCell
            ' The caption comes from the Language dictionary. If the key has no translation, the
            ' key itself is shown as text.
            If Language.ContainsKey("copiafattura") Then
                c.Text = Language("copiafattura")
            Else
                c.Text = "copiafattura"
            End If
            r.Cells.Add(c)
            tb.Rows.Add(r)
            ' The table is appended after whatever the window already contains, so the header only
            ' appears on top if this runs before other content is added.
            Window.Controls.Add(tb)
        Catch ex As Exception
            'Scrive l'errore al posto giusto
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Controlla la parte obbligatoria della pagina web
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ControllaDatiCopiaFatt() As String
        ' The connection is only used for the lookups at the end. No transaction is started
        ' because nothing is written.
        Dim Connessione As New OdbcConnection

        Try
            'Prepara il connection string
            Connessione.ConnectionString = Login.DBAziendaString
            'nn  lo potre mai fare un commit perchè questa funzione nn mi crea righe nuove... !
            'mi limito ad aprire e chiudere il tutto senza fare commit
            Connessione.Open()
            ' The checks run in a fixed order and the first failure returns its message key. For
            ' example, if both numerofattura and valuta are missing, only "at_numerofattura" comes
            ' back.
            If Request("numerofattura") Is Nothing OrElse Request("numerofattura").Trim = "" Then
                Connessione.Close()
                Return "at_numerofattura"
            End If

            ' This check and the five after it compare the raw value without Trim, so a value made
            ' only of spaces passes. The number, currency, causale and payment-mode checks trim
            ' first.
            If Request("intestatario") Is Nothing OrElse Request("intestatario") = "" Then
                Connessione.Close()
                Return "at_vuotointestatario"
            End If
            If Request("indirizzointestatario") Is Nothing OrElse Request("indirizzointestatario") = "" Then
                Connessione.Close()
                Return "at_vuotoindirizzointestatario"
            End If
            If Request("cliefatt") Is Nothing OrElse Request("cliefatt") = "" Then
                Connessione.Close()
                Return "at_vuotocliefatt"
            End If
            If Request("indirizzocliefatt") Is Nothing OrElse Request("indirizzocliefatt") = "" Then
                Connessione.Close()
                Return "at_vuotoindirizzocliefatt"
            End If
            If Request("rifcliesped") Is Nothing OrElse Request("rifcliesped") = "" Then
                Connessione.Close()
                Return "at_vuotorifcliesped"
            End If
            If Request("indirizzocliesped") Is Nothing OrElse Request("indirizzocliesped") = "" Then
                Connessione.Close()
                Return "at_vuotoindirizzocliesped"
            End If
            If Request("valuta") Is Nothing OrElse Request("valuta").Trim = "" Then
                Connessione.Close()
                Return "at_vuotovaluta"
            End If
            If Request("causale") Is Nothing OrElse Request("causale").Trim = "" Then
                Connessione.Close()
                Return "at_vuotocausale"
            End If
            If Request("modalitapagamento") Is Nothing OrElse Request("modalitapagamento").Trim = "" Then
                Connessione.Close()
                Return "at_modalitapagamento"
            End If

            'PARTE PER CONTROLLARE IL NUM_FATTURA DI NUOVA INSERZIONE
            'intanto prendo la causale che mi serve per fare il controllo
            Dim CausProv As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(Connessione, Request("causale").Trim)
            ' An empty code means the causale was not found. The exception is caught below, so the
            ' caller receives "er_ControllaDatiCopiaFatt" rather than an at_ key.
            If (CausProv.Codice Is Nothing) OrElse (CausProv.Codice.Trim = "") Then
                Throw New Exception("er_RecuperaCausaleVendita_" + Request("causale").Trim)
            End If

            'ora controllo se il numero fattura che proviene dalla UI è gia utilizzato 
            'appartiene ad altri (se rientro nello stesso num fattura lo lascio passare)
            If Not FunzioniFattureVendita.ControllaNumeroFatturaVenditaUnivoco(Connessione, Nothing, Request("numerofattura"), 0) Then
                ' The uniqueness check is called with no transaction and 0 as its last argument.
                Connessione.Close()
                Return "at_numerofatturanonunivoco"
            End If

            ' datafattura is not among the required fields above, so it is passed exactly as
            ' received, possibly Nothing. The code of the resolved causale is used, not the raw
            ' request value.
            If Not FunzioniFattureVendita.ControllaNumeroFatturaVenditaCorrettoConData(Connessione, Nothing, Request("numerofattura"), Request("datafattura"), CausProv.Codice, False) Then
                Connessione.Close()
                Return "at_numerofatturanoncorretto"
            End If

            Connessione.Close()
            ' An empty string means every check passed. Any other value is a message key: at_ for
            ' a user input problem, er_ for a failure that was logged.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiCopiaFatt"
        Finally
            ' The early returns already close the connection. This Finally matters for the
            ' exception path, for example when Open or a lookup throws.
            If Not Connessione.State = Data.ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Function

    Private Sub CopiaFatt()
        Try
            ' A missing or blank field gives key 0. Otherwise the string is converted implicitly
            ' to Integer, and a non-numeric value throws, is logged, and no copy happens.
            Dim chiavecopy As Integer = 0
            If (Request("contattorifintestatario") Is Nothing) OrElse (Request("contattorifintestatario").Trim = "") Then
                chiavecopy = 0
            Else
                chiavecopy = Request("contattorifintestatario")
            End If


            Dim chiavecopyfatt As Integer = 0

            ' Same rule as the holder contact: blank means 0, non-numeric text ends the copy
            ' through the Catch.
            If (Request("contattoriffatturazione") Is Nothing) OrElse (Request("contattoriffatturazione").Trim = "") Then
                chiavecopyfatt = 0
            Else
                chiavecopyfatt = Request("contattoriffatturazione")
            End If

            Dim chiavecopysped As Integer = 0

            ' Same rule for the shipping contact key.
            If (Request("contattorifspedizione") Is Nothing) OrElse (Request("contattorifspedizione").Trim = "") Then
                chiavecopysped = 0
            Else
                chiavecopysped = Request("contattorifspedizione")
            End If

            ' CopiaFattura receives the source invoice key and the new header values and returns
            ' the key of the new invoice. scontopagamento goes through CDec, and
            ' tiposcontopagamento goes through CInt and is then cast to the enum. A non-numeric
            ' value there throws before the copy starts.
            Dim dimchiave As Integer = FunzioniFattureVendita.CopiaFattura(Request("chiavefattura"), Request("numerofattura"), Request("datafattura"), Request("intestatario"), chiavecopy, Request("indirizzointestatario"), Request("causale"), Request("cliefatt"), chiavecopyfatt, Request("indirizzocliefatt"), Request("rifcliesped"), Request("indirizzocliesped"), chiavecopysped, Request("valuta"), Request("modalitapagamento"), CDec(Request("scontopagamento")), CType(CInt(Request("tiposcontopagamento")), FunzioniModalitaPagamento.tipoScontoPag), Request("riferimentifatture"))
            ' A non-positive key is treated as failure, and a PWWindow with the "er_copiafatt"
            ' message is added to the page.
            If dimchiave <= 0 Then
                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "er_copiafatt", Request, "", "", "", "", "", ""))
            Else
                'Vuol dire che ha inserito un nuovo elemento
                Dim querystring As String = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                querystring = querystring & "&page=6"
                querystring = querystring & "&chiavefattura=" & dimchiave
                Dim s As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                ' The generated script switches the browser tab to the new invoice, opened in edit
                ' mode.
                s.InnerHtml = Utility.CreaScriptCambioTab("default.aspx?" & querystring & "&modalitascheda=modifica", "")
                Me.Controls.Add(s)
            End If
        Catch ex As Exception
            ' Exceptions are only logged. Unlike the dimchiave <= 0 case, no error window is shown
            ' to the user.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' This constructor leaves Utility, Login, ListaFunzioni and ListaParametri unassigned. They
    ''' must be set before any method here runs, because every method dereferences Login or Utility.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Stores the references given by the caller. ListaParametri is later read by StampaDocumento
    ''' for the letterhead option.
    ''' </summary>
    Public Sub New(UtilityValue As TelnoVan.TelnoVan, LoginValue As StrutturaLogin, ListaFunzioniValue As Generic.Dictionary(Of String, String), ListaParametriValue As Generic.Dictionary(Of String, String))
        Utility = UtilityValue
        Login = LoginValue
        ListaFunzioni = ListaFunzioniValue
        ListaParametri = ListaParametriValue
    End Sub

    ''' <summary>
    ''' Genera il report xls del risultato della ricerca
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraStampaTestataFatture()
        Try
            ' Looks up the report file name for code "testatefattven" in table vl_report_xls_desc.
            ' The filter is built by concatenating the user's Lingua into the SQL condition, so
            ' each language can have its own file name.
            Dim strfile As String = Utility.GetCodeValue(Login.DBString, "vl_report_xls_desc", "testatefattven", "CODICE", "VALORE", False, New System.Collections.Specialized.StringCollection From {"LINGUA = '" & Login.Lingua & "'"}, "")
            ' The path is the generic folder plus the looked-up name plus ".xlsx". It is then
            ' encrypted, and that encrypted form is used both in the job parameters and in the
            ' progress URL.
            Dim Indirizzo As String = Utility.CreatePath(TypePath.Generic, "GENERIC", "", "", 0, "") & strfile & ".xlsx"
            Indirizzo = Utility.CryptData(Indirizzo)

            Dim loadinfo As New FiltriXLSTestateFatt

            ' If(x, "") turns every missing request field into an empty string, so the filter
            ' object handed to the job never holds Nothing in these properties.
            loadinfo.OrdinamentoDettaglio = If(Request("orddettaglio"), "").Trim
            loadinfo.OrdinamentoVerso = If(Request("ordverso"), "").Trim

            loadinfo.Numero = If(Request("findnumerofattura"), "").Trim
            loadinfo.Causale = If(Request("findcausale"), "").Trim
            loadinfo.Intestatario = If(Request("findclieint"), "").Trim
            loadinfo.ClieFatt = If(Request("findcliefatt"), "").Trim
            loadinfo.ClieSped = If(Request("findcliesped"), "").Trim

            loadinfo.DataDocIni = If(Request("finddatacreazioneinizio"), "").Trim
            loadinfo.DataDocFine = If(Request("finddatacreazionefine"), "").Trim
            loadinfo.DataCreazione = If(Request("finddatacreazione"), "").Trim
            loadinfo.UtenteCreazione = If(Request("cercautcreazione"), "").Trim

            loadinfo.FindItaEst = If(Request("itaest"), "").Trim
            loadinfo.FindIndSped = If(Request("findindirizzospedizione"), "").Trim
            loadinfo.FindDocArch = If(Request("finddocarchiviato"), "").Trim
            loadinfo.FindinvioMail = If(Request("findinviomail"), "").Trim
            loadinfo.FindStatoPagamento = If(Request("findstatopagamento"), "").Trim
            loadinfo.FindEsitoPagamento = If(Request("findesitopagamento"), "").Trim
            loadinfo.FindStatoFattele = If(Request("findstatofattele"), "").Trim
            loadinfo.FindStatoCont = If(Request("findstatocont"), "").Trim
            loadinfo.ListaChiaviFatture = If(Request("listachiavi"), "").Trim

            loadinfo.FindAssociazione = If(Request("cercaassociazione"), "").Trim

            ' The parameter string is space-separated: login id, session id, the report name, and
            ' finally the path and filter object. The last two are packed by EncodeParameters with
            ' ':' and '\' and then passed through EncodeParameterArgument.
            Dim parametridalanciare As String = ""
            parametridalanciare = parametridalanciare & Login.IDLogin
            parametridalanciare = parametridalanciare & " " & Login.SessionID
            parametridalanciare = parametridalanciare & " " & "ReportXLSTestateFattureVendita"
            parametridalanciare = parametridalanciare & " " & TelnoVan.EXEParamHelper.EXEParamHelper.EncodeParameterArgument(TelnoVan.EXEParamHelper.EXEParamHelper.EncodeParameters(New Object() {Indirizzo, loadinfo}, ":"c, "\"c))

            ' A negative job code is turned into an exception. In that case it is logged and no
            ' progress script is emitted.
            Dim codicejob As Integer = FunzioniPegasoWeb.LanciaJob(0, "GenerazioneReport", FunzioniPegasoWeb.jobsType.GenerazioneReport, Login.Azienda, Login.Utente, Date.Now, Login.SessionID, parametridalanciare, "", "", "", True, 0D, 0D)

            If codicejob < 0 Then Throw New Exception("er_LanciaJob")
            Dim s As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' Builds the query for an AjaxExecute call that polls the job with action
            ' aggiornaavanzamento. It carries the job key, the encrypted file path and the xlsx
            ' mime type.
            s.InnerHtml += "AjaxExecute('app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
            s.InnerHtml += "&page=" & System.Web.HttpUtility.UrlEncode(Request("page"))
            s.InnerHtml += "&azione=aggiornaavanzamento"
            s.InnerHtml += "&lanciato=true"
            s.InnerHtml += "&tipoexe=report"
            s.InnerHtml += "&indirizzofile=" & Indirizzo
            s.InnerHtml += "&mime=" & "xlsx"
            s.InnerHtml += "&chiavejob=" & codicejob

            ' GeneraUrl receives the query while the JavaScript string literal is still open. The
            ' closing quote, target container, POST method and remaining arguments are appended
            ' only afterwards.
            GeneraUrl(s.InnerHtml, False, False, False)
            ' container2 is JavaScript-escaped because it is placed inside a quoted script
            ' argument.
            s.InnerHtml += "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST',null,false);"
            Me.Controls.Add(s)
        Catch ex As Exception
            'Scrive l'errore al posto giusto
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub StampaDocumento()
        ' Three connections are used. connDocu works on the company DB inside Transazione,
        ' connDocuT works on the archive DB inside transazioneArch, and connAz reads the company
        ' DB outside any transaction.
        Dim connAz As New Odbc.OdbcConnection
        Dim connDocu As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Dim connDocuT As New Odbc.OdbcConnection
        Dim transazioneArch As Odbc.OdbcTransaction = Nothing
        Dim testataFatt As FunzioniFattureVendita.TestataFatturaVendita
        Dim anag As FunzioniElementi.AnagraficaElementi
        Dim listaanagr As Hashtable
        Try

            connDocu.ConnectionString = Login.DBAziendaString
            connDocu.Open()
            connDocuT.ConnectionString = Login.DBArchivioString
            connDocuT.Open()
            transazioneArch = connDocuT.BeginTransaction()
            Transazione = connDocu.BeginTransaction()
            connAz.ConnectionString = Login.DBAziendaString
            connAz.Open()

            testataFatt = New FunzioniFattureVendita.TestataFatturaVendita
            anag = New FunzioniElementi.AnagraficaElementi
            listaanagr = New Hashtable

            ' First pass: chiavefattura is a comma-separated list, and blank or "null" entries are
            ' skipped. For "12,null,15" only 12 and 15 are processed.
            For Each chiavefatt As String In If(Request("chiavefattura"), "").Trim.Split(","c)
                If (chiavefatt Is Nothing OrElse chiavefatt.Trim = "") OrElse (chiavefatt.Trim = "null") Then Continue For

                'applico il bollo(se serve)
                If ("," & If(Request("kfattbollo"), "").Trim & ",").Contains("," & Integer.Parse(chiavefatt) & ",") Then
                    ' The key is normalised by Integer.Parse and matched inside the comma-wrapped
                    ' kfattbollo list. With kfattbollo "15", ",15," contains ",15,", so only
                    ' invoice 15 gets the stamp. A non-numeric key throws and rolls back.
                    If Not FunzioniFattureVendita.ApplicaBolloVirtuale(connDocu, Transazione, chiavefatt, True) Then Throw New Exception("er_ApplicaBolloVirtuale_" & chiavefatt)
                End If
            Next

            ' The stamps are committed before printing starts and a fresh transaction opens for
            ' the second pass. If printing later fails, the applied stamps remain.
            Transazione.Commit()
            Transazione = connDocu.BeginTransaction()

            For Each chiavefatt As String In If(Request("chiavefattura"), "").Trim.Split(","c)
                If (chiavefatt Is Nothing OrElse chiavefatt.Trim = "") OrElse (chiavefatt.Trim = "null") Then Continue For

                testataFatt = FunzioniFattureVendita.RecuperaTestataFatturaVendita(connDocu, Transazione, chiavefatt)
                ' A non-positive key means the header could not be loaded. The whole run is rolled
                ' back and the user is sent to the invoice page with "er_stampadoc".
                If testataFatt.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & chiavefatt)
                'recupero le istanze per le anagrafiche che mi servono (nome lingua e numero cpleffettuata stampa)
                If Not listaanagr.ContainsKey(If(testataFatt.IntestatarioOriginale, "").Trim) Then
                    anag = FunzioniElementi.PrelevaAnagraficaElementi(connAz, If(testataFatt.IntestatarioOriginale, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.CollocatoreAziende, False, False, False, False, False)
                    If (anag.Codice Is Nothing) OrElse (anag.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi_" & If(testataFatt.IntestatarioOriginale, "").Trim)
                    listaanagr.Add(If(testataFatt.IntestatarioOriginale, "").Trim, anag)
                End If

                ' Print configurations are selected by causale, holder, holder nation from the
                ' cached record, and current user.
                Dim Configurazioni As ArrayList = FunzioniStampe.RecuperaConfigurazioni(connAz, FunzioniStampe.Tipologia.FatturaVendita, testataFatt.Causale, "", listaanagr.Item(If(testataFatt.IntestatarioOriginale, "").Trim).Nazione, testataFatt.IntestatarioOriginale, Login.Utente, "", "")

                'non ho trovato configurazione
                If Not Configurazioni Is Nothing AndAlso Configurazioni.Count > 0 Then
                    ' An already printed invoice is not regenerated. Its archived document is
                    ' looked up and queued again, once per configuration.
                    If testataFatt.Stampato = True Then
                        'Recupera il documento, lo copia e lo accoda
                        'prima di vedere se BISogna creare il doc, controllo se gia é archiviato...
                        'se é archiviato -> RISTAMPO
                        'se non é archiviato -> CREO IL DOC

                        Dim doc As FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(connAz, testataFatt.Chiave, "FATTURAVENDITA")
                        If doc.Codice <= 0 Then Throw New Exception("er_DOC")
                        'chiave doc x la tabella documentiastampare
                        'aggiungere elemento nella tabella DocumentiAStampare
                        For Each conf As FunzioniStampe.ConfigurazioneStampa In Configurazioni
                            If Not FunzioniStampe.InserisciDocumentoDaStampare(connDocu, Transazione, "", conf.Stampante, "", doc.Codice, FunzioniStampe.Tipologia.FatturaVendita, 1, 0, conf.Chiave, 0, 0, conf.CodaStampa, conf.IncrementaEtich, "") Then Throw New Exception("er_InserisciDocumentoDaStampare_Ftve_" & testataFatt.Chiave)
                        Next
                    Else
                        ' nostampaimballi is a String. The parsed Boolean is converted back to
                        ' "True" or "False" before being passed to GeneraPdfFattura, and invalid
                        ' text throws and rolls back the run.
                        Dim nostampaimballi As String = "False"
                        If Not Request("stampaimballi") Is Nothing AndAlso Request("stampaimballi").Trim <> "" Then
                            nostampaimballi = Boolean.Parse(Request("stampaimballi"))
                        End If
                        Dim usacartaintestata As Boolean = False
                        ' Letterhead paper is used only when the ATT_MODALITACARTAINTESTATA
                        ' parameter is true and the request also asks for it. Otherwise it stays
                        ' False.
                        If ListaParametri.ContainsKey("ATT_MODALITACARTAINTESTATA") AndAlso Boolean.Parse(ListaParametri("ATT_MODALITACARTAINTESTATA")) Then
                            If Not Request("usacartaintestata") Is Nothing AndAlso Request("usacartaintestata").Trim <> "" Then
                                usacartaintestata = Boolean.Parse(Request("usacartaintestata"))
                            End If
                        End If
                        ' GeneraPdfFattura returns an encrypted path, which is decrypted before
                        ' archiving. An empty result means no document, so nothing is archived or
                        ' queued for that invoice.
                        Dim stampaper As String = GeneraPdfFattura(testataFatt.Chiave, nostampaimballi, ListaParametri, usacartaintestata)
                        If Not (stampaper Is Nothing OrElse stampaper.Trim = "") Then
                            ' Archiving writes through both the company and the archive
                            ' transactions. The returned document key is what gets queued for each
                            ' configuration.
                            Dim chiave As Integer = FunzioniFattureVendita.ArchiviaDocFatturaVendita(connDocu, Transazione, connDocuT, transazioneArch, testataFatt.Chiave, Utility.DecryptData(stampaper), False, False, "")
                            If chiave <= 0 Then Throw New Exception("er_ArchiviaDocFatturaVendita_" & testataFatt.Chiave)
                            For Each conf As FunzioniStampe.ConfigurazioneStampa In Configurazioni
                                If Not FunzioniStampe.InserisciDocumentoDaStampare(connDocu, Transazione, "", conf.Stampante, "", chiave, FunzioniStampe.Tipologia.FatturaVendita, 1, 0, conf.Chiave, 0, 0, conf.CodaStampa, conf.IncrementaEtich, "") Then Throw New Exception("er_InserisciDocumentoDaStampare_" & testataFatt.Chiave)
                            Next
                        End If
                    End If

                End If
            Next

            ' The company transaction is committed first, then the archive one. Setting each
            ' variable to Nothing keeps the Catch from rolling back an already committed
            ' transaction, so if the archive commit fails only the archive side is rolled back.
            Transazione.Commit()
            Transazione = Nothing
            transazioneArch.Commit()
            transazioneArch = Nothing

            connDocuT.Close()
            connDocu.Close()
            connAz.Close()
            ' An empty message returns to the invoice page as a success. The Catch uses
            ' "er_stampadoc" instead.
            VaiSchedaFattura("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Transazione Is Nothing Then
                Transazione.Rollback()
            End If
            If Not transazioneArch Is Nothing Then
                transazioneArch.Rollback()
            End If
            VaiSchedaFattura("er_stampadoc")
        Finally
            'chiudo solo se diverso da Closed, se mettevo solo if connessione.state=closed allora anche se era nothing non veniva eseguito il close
            If Not connDocu.State = Data.ConnectionState.Closed Then
                connDocu.Close()
            End If
            If Not connDocuT.State = Data.ConnectionState.Closed Then
                connDocuT.Close()
            End If
            If Not connAz.State = Data.ConnectionState.Closed Then
                connAz.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Mostra lo storico dei vari esiti dell'invio al fattele
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowDettagliFattEle()
        ' The connection is opened here and handed to GeneraWindowDettagliFattEle_Tabella, which
        ' fills the window from it.
        Dim Connessione As New OdbcConnection
        Try
            'Prepara il connection string
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            ' The window id "windowdettaglifattele" is the same id used by the key list and the
            ' close handler below.
            Dim Window As New WebWindow.WebWindow(Login, "windowdettaglifattele", True, Request("container2"))
            If Language.ContainsKey("dettaglifattele") Then
                Window.Title = Language("dettaglifattele")
            Else
                Window.Title = "dettaglifattele"
            End If

            Window.Height = 400
            Window.Width = 800
            GeneraWindowDettagliFattEle_Tabella(Connessione, Window)
            ' Closing the window deactivates both key lists registered below, one for actions and
            ' one for the tool functions.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowdettaglifattele');DeActivateFunctionKeyList('toolwindowdettaglifattele');"
            Me.Controls.Add(Window)

            'Dissemina le key list delle azioni e delle funzioni
            Dim keyactions As New KeyboardManager.KeyboardButtonsListAction
            ' Enter is mapped to the control named after this control's ClientID plus
            ' "_ButtonConferma".
            keyactions.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim km As ControlliGrafici.KeyboardManager = New KeyboardManager(Login, keyactions, "windowdettaglifattele")
            Me.Controls.Add(km)

            ' The tool key list is registered with an empty function list under
            ' "toolwindowdettaglifattele".
            Dim kmtool As ControlliGrafici.KeyboardManager = New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowdettaglifattele")
            Me.Controls.Add(kmtool)
            Dim Div As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' Container4 and Container5 are added empty. They act as target containers for content
            ' loaded later.
            Div.ID = "Container4"
            Me.Controls.Add(Div)

            Div = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Div.ID = "Container5"
            Me.Controls.Add(Div)

            Connessione.Close()
        Catch ex As Exception
            'Scrive l'errore al posto giusto
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not Connessione.State = Data.ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub

End Class
