' Renders the sales invoice search control and handles its request actions, choosing what to do
' from the "azione" value in the request. Page_Load reads the login from session and loads the
' phrase dictionary. It then calls InizializzaValori, which fills the configuration fields, and
' only after that dispatches on the action. An empty action emits three containers and a script
' that calls the control again through Ajax with azione=showtable. Paging actions call the
' matching paging method and then StampaTabella. Sending mail runs InviaMail, which applies
' virtual stamp duty, commits, then archives or reuses each invoice PDF inside ODBC transactions
' on the company and archive databases.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class RicercaFatture
    Inherits System.Web.UI.UserControl
    'Dichiaro gli oggetti globali alla classe
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Phrase dictionary for the login language, loaded from the application Dictionary folder and
    ''' passed to every PWWindow popup.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Function settings for the application named in the request "app"; read for rows per page,
    ''' default ordering and default display mode.
    ''' </summary>
    Private ListaFunzioni As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Parameter settings for the same application; supply decimal counts, the minimum amount for
    ''' stamp duty and the FILTAGGT flags, and are passed on to OperazioniFatture.
    ''' </summary>
    Private ListaParametri As Generic.Dictionary(Of String, String)
    Private ListaFunzioniImpostazioniPegaso As Generic.Dictionary(Of String, String)
    Private ListaModuli As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Taken from session "PWLOGIN"; supplies the connection strings, language, user name and
    ''' session id used throughout.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Created in InizializzaValori, so Page_Load can use it only after that call has run.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniStampe As PWKernel.FunzioniStampe
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Private FunzioniContabilita As PWKernel.FunzioniContabilita

    'Definisco le variabili di sessione gestendo prima il caso in cui la pagina è sempre stata aperta oppure dopo una postback
    Private NumeroRighePerPagina As Integer
    ''' <summary>
    ''' ActualPage and TotalPage come from the request and are 1 when absent.
    ''' </summary>
    Private TotalPage As Integer
    Private ActualPage As Integer
    ''' <summary>
    ''' Ordering column and direction: request value first, then the function default, then
    ''' NUMEROFATTURA / "decrescente".
    ''' </summary>
    Private Ord_Dettaglio As String
    Private Ord_Verso As String
    ''' <summary>
    ''' Decimal counts default to 2 and can be overridden by parameters; the totals count is always
    ''' 2.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer
    ''' <summary>
    ''' Defaults to 4 unless RIGHEXAUTOCOMPLETAMENTO is set.
    ''' </summary>
    Private NumeroRigheAutocompletamento As Integer
    ''' <summary>
    ''' Document types the user may view, as returned for the VISUALIZZAZIONE authorization.
    ''' </summary>
    Private ListaTipiDocAutorizzati As String
    Private ListaModuliScadenziari As Generic.Dictionary(Of String, String)
	''' <summary>
	''' Display mode: the request "modalita", else MODALITADEFAULTRICERCAFATTURA, else "normale".
	''' </summary>
	Private ModVisualizza As String
	''' <summary>
	''' Only CurrencyDecimalSeparator is changed. Decimal.Parse with a provider reads the number
	''' decimal separator, which is "." in a new instance, so the comma is swapped for a dot before
	''' parsing.
	''' </summary>
	Private FormatoDecimali As System.Globalization.NumberFormatInfo
	''' <summary>
	''' Zero when IMPORTOFATTMINBOLLO is missing or empty.
	''' </summary>
	Private ImportoFatturaMinBollo As Decimal

	''' <summary>
	''' A fixed ID keeps Me.ClientID predictable, and GeneraContainer builds the container ids sent
	''' to the client from it.
	''' </summary>
	Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
		'ID della pagina
		Me.ID = "RicercaFatture"
	End Sub
    ''' <summary>
    ''' Order matters here: Login must be set before Utility is built, and InizializzaValori must
    ''' run before the action switch, which relies on ListaFunzioni and FunzioniFattureVendita.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        'Recupera il login dalle sessioni
        Login = Session("PWLOGIN")

        'Instanzio gli oggetti Funzioni
        Utility = New TelnoVan.TelnoVan(Login)
        ' Any exception from here on is logged under "PWNET" and the page renders whatever
        ' controls were added before the failure.
        Try

            'Recupera il dizionario delle frasi
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), "application")

            'Controllo azioni da fare
            InizializzaValori()

            'Controllo lo switch di caricamento dei dati
            Select Case Request("azione") & ""
                ' First render only builds the shell; the table arrives from the Ajax call with
                ' azione=showtable, which falls into Case Else below.
                Case ""
                    GeneraContainer()
                Case "inviamail"
                    ' With no invoice keys selected, only a warning popup is shown.
                    If (Request("chiavifatture") & "").Trim = "" Then
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_nessunafatturasel", Request))
                    Else
                        ' "true" means the user has already answered the virtual stamp window, so
                        ' the check is skipped.
                        If Request("confermato3") & "" = "true" Then
                            InviaMail()
                        Else
                            ' Result 1 sends straight away, 0 asks the user about the stamp first,
                            ' and 2 shows an error; any other value adds nothing to the page.
                            Select Case FunzioniFattureVendita.ControlloFatturePerAppBolloVirt((Request("azione") & "").Trim, Request("chiavifatture"), False)
                                Case 1
                                    InviaMail()
                                Case 0
                                    GeneraWindowAppBolloVirt()
                                Case 2
                                    Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "er_inviamail", Request))
                            End Select
                        End If
                    End If

                ' Each paging action adjusts the page fields first and then redraws the table with
                ' them.
                Case "pagebackward"
                    PageBackward()
                    StampaTabella()
                Case "pageforward"
                    PageForward()
                    StampaTabella()
                Case "pagestart"
                    PageStart()
                    StampaTabella()
                Case "pageend"
                    PageEnd()
                    StampaTabella()
                Case "pagego"
                    PageGo()
                    StampaTabella()
                ' Also reached by "showtable" and by any unknown action.
                Case Else
                    'Sblocco tutti i record eventualmente bloccati
                    'Siccome questa è la pagina da cui si esce dai processi, sblocco tutto
                    FunzioniFattureVendita.SbloccaRecordFattureInTransito(False, "SessionID")
                    FunzioniFattureVendita.SbloccaRecordFattureVendita(False, Login.SessionID)
                    StampaTabella()

                    'Se la richiesta contiene un comando "informazioni" devo aprire un popup con il testo
                    'Indicato nella richiesta e nel parametro
                    If Request("informazioni") <> "" Then
                        ' Opens a popup whose message key is the "informazioni" value, with the
                        ' optional "parametro" value.
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, Request("informazioni"), Request, Request("parametro")))
                    End If
            End Select

        Catch ex As Exception
            'Errore generico non classificato
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Uses two connections, company and archive, each with its own transaction. Stamp duty is
    ''' applied and committed first. The invoices are then archived or moved to the transit area,
    ''' both transactions are committed, and the user is redirected with ok_inviamail or
    ''' er_inviamail.
    ''' </summary>
    Private Sub InviaMail()
        Dim ConnAz As New OdbcConnection
        Dim TransAz As OdbcTransaction = Nothing

        Dim ConnAr As New OdbcConnection
        Dim TransAr As OdbcTransaction = Nothing

        Try
            ConnAz.ConnectionString = Login.DBAziendaString
            ConnAz.Open()
            TransAz = ConnAz.BeginTransaction()

            ConnAr.ConnectionString = Login.DBArchivioString
            ConnAr.Open()
            TransAr = ConnAr.BeginTransaction()

            Dim myFunzioniFattureVendita As New PWKernel.FunzioniFattureVendita(Login)
            Dim myFunzioniDocumentale As New PWKernel.FunzioniDocumentale(Login)
            Dim myFunzioniInvioDocumenti As New PWKernel.FunzioniInvioDocumenti(Login)

            'Vado ad archiviare le fatture a livello di PDF
            If (Request("chiavifatture") & "") <> "" Then
                ' Keys arrive as a comma separated list, e.g. "12,15".
                Dim aRequestChiavi() As String = Request("chiavifatture").Split(",")
                'Applico prima i valori dei bolli, poi successivamente mando le mail
                '(sennò mando la mail senza le modifiche della marca da bollo)
                For Each RequestChiave As String In aRequestChiavi
                    ' Wrapping both sides in commas gives an exact match. With kfattbollo "3,15",
                    ' key "15" gives ",15," and matches, while key "1" gives ",1," and does not
                    ' match the 1 inside 15. A key that is not an integer makes Integer.Parse
                    ' throw, which leads to the rollback branch.
                    If ("," & (Request("kfattbollo") & "").Trim & ",").Contains("," & Integer.Parse(RequestChiave) & ",") Then
                        'Verifico l'esistenza del parametro e nel caso ci sia applico il bollo virtuale
                        'in base all'importo della fattura
                        If Not myFunzioniFattureVendita.ApplicaBolloVirtuale(ConnAz, TransAz, RequestChiave, True) Then Throw New Exception("er_ApplicaBolloVirtuale_" & RequestChiave)
                    End If
                Next
                'Riapro la transazione per fare in modo che prenda gli importi dei bolli
                TransAz.Commit()
                TransAz = ConnAz.BeginTransaction()

                'Ciclo nuovamente sulle chiavi per inviare le mail dei documenti archiviati nell'area
                'Riportata per le mail
                For Each RequestChiave As String In Request("chiavifatture").Split(",")
                    ' This loop skips empty and non-numeric keys, unlike the stamp loop.
                    If (RequestChiave & "") <> "" AndAlso IsNumeric(RequestChiave) Then

                        Dim myTestata As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = myFunzioniFattureVendita.RecuperaTestataFatturaVendita(ConnAz, TransAz, RequestChiave)
                        ' A key of zero or less means the header was not found.
                        If myTestata.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataFatturaVendita")
                        End If

                        ' A printed invoice already has an archived document, so that document is
                        ' only moved into the transit area without a new PDF.
                        If myTestata.Stampato Then
                            'Se il documento è già stato stampato allora mi basta prenderlo e metterlo come
                            'transitabile
                            Dim myFileDocumento As PWKernel.FunzioniDocumentale.DocumentProperty = myFunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(ConnAz, TransAz, myTestata.Chiave, "FATTURAVENDITA")

                            ' Codice zero or less means no archived FATTURAVENDITA document exists
                            ' for this invoice.
                            If myFileDocumento.Codice <= 0 Then
                                Throw New Exception("er_PrelevaDocumentoDaChiaveDoc")
                            End If
                            If Not myFunzioniInvioDocumenti.InserisciInDocumentiInAreaDiTransito(ConnAz, TransAz, myFileDocumento.Codice) Then
                                Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                            End If
                        Else
                            Dim FilePDF As String = ""
                            ' Passed as the text "False" or "True"; it becomes "True" only for one
                            ' specific MODALITASTAMPA value.
                            Dim GeneraPDFStampa As String = False.ToString
                            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso Login.ParametriAziendali("MODALITASTAMPA") & "" = "GALDANEX" Then
                                'Passo con il valore HTML
                                GeneraPDFStampa = True.ToString
                            End If
							' Built with this control's Utility, Login and dictionaries, so PDF
							' generation uses the same settings as the page.
							Dim OpFatture As OperazioniFatture = New OperazioniFatture(Utility, Login, ListaFunzioni, ListaParametri)
							FilePDF = OpFatture.GeneraPdfFattura(RequestChiave, GeneraPDFStampa, ListaParametri, False)
                            ' An empty result means no PDF was produced. Otherwise the returned
                            ' value is decrypted with Utility.DecryptData before it is archived.
                            If FilePDF.Trim = "" Then
                                Throw New Exception("er_GeneraPdfFattura_" & RequestChiave)
                            End If

                            'Archivio il documento
                            If myFunzioniFattureVendita.ArchiviaDocFatturaVendita(ConnAz, TransAz, ConnAr, TransAr, RequestChiave, Utility.DecryptData(FilePDF), True) <= 0 Then
                                Throw New Exception("er_ArchiviaDocFatturaVendita")
                            End If
                        End If
                    End If
                Next
            End If

            ' The company transaction commits first and is then cleared, so a failure in the
            ' archive commit will not roll back a transaction that is already committed.
            TransAz.Commit()
            TransAz = Nothing
            TransAr.Commit()

            ConnAz.Close()
            ConnAr.Close()

            ' Reached only when both commits succeed.
            VaiRicercaFattura("ok_inviamail")

        Catch ex As Exception
            ' Each transaction still pending is rolled back before the error redirect.
            Utility.LogRecord(ex, Login.Utente)
            If TransAz IsNot Nothing Then TransAz.Rollback()
            If TransAr IsNot Nothing Then TransAr.Rollback()

            VaiRicercaFattura("er_inviamail")
        Finally
            ' State 0 is ConnectionState.Closed, so this closes only connections the earlier code
            ' left open on failure.
            If ConnAz.State <> 0 Then ConnAz.Close()
            If ConnAr.State <> 0 Then ConnAr.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the settings for the application in the request "app" and creates the kernel helpers.
    ''' Each display value is resolved as request value, then configured setting, then a fixed
    ''' default. An exception is logged and ends the method, leaving the remaining fields at their
    ''' type defaults.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            'Recupera il dizionario delle funzioni
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            'Recupera il dizionario delle impostazioni Pegaso che valgono
            'per la gestione Fatture di Vendita
            ListaFunzioniImpostazioniPegaso = Utility.GetFunctions("ImpostazioniPegaso", "", True, False)
            'Recupera il dizionario dei parametri
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            'Recupera il dizionario dei moduli dell'utente
            ListaModuli = Utility.GetUserModules(Request("app"), True, False)

            'Instanzio gli oggetti Funzioni
            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
            FunzioniElementi = New PWKernel.FunzioniElementi(Login)
            FunzioniStampe = New PWKernel.FunzioniStampe(Login)
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
            FunzioniContabilita = New PWKernel.FunzioniContabilita(Login)
            Dim FunzioniDocumentale As New PWKernel.FunzioniDocumentale(Login)
            ' Each authorization lookup uses a local helper that is not kept after this method.
            ListaTipiDocAutorizzati = FunzioniDocumentale.RecuperaListaTipiDocAutorizzati(PWKernel.FunzioniDocumentale.TipoAutorizzazioneDoc.VISUALIZZAZIONE)

            If ListaFunzioni.ContainsKey("RIGHEPERPAGINA") AndAlso (ListaFunzioni("RIGHEPERPAGINA") & "").Trim <> "" Then
                ' The string is converted implicitly, so a non-numeric setting throws and ends
                ' initialization.
                NumeroRighePerPagina = ListaFunzioni("RIGHEPERPAGINA")
            Else
                'Se non è impostato il parametro di numero di righe per pagina, mi fermo a 20
                'di default
                NumeroRighePerPagina = 20
            End If
            ' A non-numeric page number throws here and skips everything after it.
            If (Request("actualpage") & "") <> "" Then
                ActualPage = Integer.Parse(Request("actualpage"))
            Else
                ActualPage = 1
            End If
            If (Request("totalpage") & "") <> "" Then
                TotalPage = Integer.Parse(Request("totalpage"))
            Else
                TotalPage = 1
            End If

            'Ordinamento per Colonna
            If (Request("orddettaglio") & "").Trim <> "" Then
                Ord_Dettaglio = Request("orddettaglio")
            Else
                If ListaFunzioni.ContainsKey("ORDINAMENTODEFAULTRICERCAFATTURA") AndAlso (ListaFunzioni("ORDINAMENTODEFAULTRICERCAFATTURA") & "").Trim <> "" Then
                    Ord_Dettaglio = ListaFunzioni("ORDINAMENTODEFAULTRICERCAFATTURA")
                Else
                    Ord_Dettaglio = "NUMEROFATTURA"
                End If
            End If

            If (Request("ordverso") & "").Trim <> "" Then
                Ord_Verso = Request("ordverso")
            Else
                If ListaFunzioni.ContainsKey("ORDINAMENTODEFAULTVERSORICERCAFATTURA") AndAlso (ListaFunzioni("ORDINAMENTODEFAULTVERSORICERCAFATTURA") & "").Trim <> "" Then
                    ' The configured direction is lowercased, but a direction from the request is
                    ' used exactly as sent.
                    Ord_Verso = ListaFunzioni("ORDINAMENTODEFAULTVERSORICERCAFATTURA").ToLower
                Else
                    Ord_Verso = "decrescente"
                End If
            End If

            NumeroDecimaliValori = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then
                NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
            End If

            NumeroDecimaliQuantita = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
                NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
            End If

            NumeroDecimaliSconti = 2
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then
                NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
            End If

            ' Totals have no parameter override.
            NumeroDecimaliTotali = 2

            NumeroRigheAutocompletamento = 4
            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") AndAlso (ListaParametri("RIGHEXAUTOCOMPLETAMENTO") & "").Trim <> "" Then
                NumeroRigheAutocompletamento = ListaParametri("RIGHEXAUTOCOMPLETAMENTO")
            End If

            'Recupera Moduli Scadenziari
            ListaModuliScadenziari = Utility.GetUserModules("GestioneScadenziari", True, False)

            'Controllo se è stata data la modalità nella stringa di richiesta
            '(normale, filtraggt)
            ModVisualizza = ""
            ' The request value is trimmed, and a blank value falls through to the configured
            ' default.
            If (Request("modalita") & "").Trim <> "" Then
                ModVisualizza = (Request("modalita") & "").Trim
            Else
                If ListaFunzioni.ContainsKey("MODALITADEFAULTRICERCAFATTURA") AndAlso (ListaFunzioni("MODALITADEFAULTRICERCAFATTURA") & "").Trim <> "" Then
                    ModVisualizza = (ListaFunzioni("MODALITADEFAULTRICERCAFATTURA") & "").Trim
                Else
                    ModVisualizza = "normale"
                End If
            End If


            'Imposto il formato dell'importo decimale
            FormatoDecimali = New System.Globalization.NumberFormatInfo
            FormatoDecimali.CurrencyDecimalSeparator = ","
            ' For example "2,50" becomes "2.50" and parses to 2.50; text that is not a number
            ' throws and ends initialization.
            If ListaParametri.ContainsKey("IMPORTOFATTMINBOLLO") AndAlso ListaParametri("IMPORTOFATTMINBOLLO") <> "" Then
                ImportoFatturaMinBollo = Decimal.Parse(ListaParametri("IMPORTOFATTMINBOLLO").Replace(",", "."), FormatoDecimali)
            Else
                ImportoFatturaMinBollo = 0
            End If


        Catch ex As Exception
            'Errore generico non classificato
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds three empty divs and a script calling AjaxExecute with POST. The script sends
    ''' azione=showtable, the three container ids and the current search, paging and ordering values
    ''' from the request. The response targets the first container.
    ''' </summary>
    Private Sub GeneraContainer()
        Try
            'Aggiunta Container1
            Dim DivContainer1 As System.Web.UI.HtmlControls.HtmlGenericControl
            DivContainer1 = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivContainer1.ID = "Container1"
            Me.Controls.Add(DivContainer1)
            'Aggiunta Container2
            Dim DivContainer2 As System.Web.UI.HtmlControls.HtmlGenericControl
            DivContainer2 = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivContainer2.ID = "Container2"
            Me.Controls.Add(DivContainer2)
            'Aggiunta Container3
            Dim DivContainer3 As System.Web.UI.HtmlControls.HtmlGenericControl
            DivContainer3 = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivContainer3.ID = "Container3"
            Me.Controls.Add(DivContainer3)
            'Aggiunta Script
            Dim Script1 As System.Web.UI.HtmlControls.HtmlGenericControl
            Script1 = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' Each value passes through ValoreRichiestaScript because it is placed inside a
            ' single-quoted JavaScript string.
            Script1.InnerHtml = "AjaxExecute('app=" & ValoreRichiestaScript("app")
            Script1.InnerHtml &= "&page=" & ValoreRichiestaScript("page")
            Script1.InnerHtml &= "&azione=showtable"
            ' The container ids are sent as ClientID_ID, so the server side of the Ajax call
            ' receives the same names these divs were given here.
            Script1.InnerHtml &= "&container1=" & Me.ClientID & "_" & DivContainer1.ID
            Script1.InnerHtml &= "&container2=" & Me.ClientID & "_" & DivContainer2.ID
            Script1.InnerHtml &= "&container3=" & Me.ClientID & "_" & DivContainer3.ID
            Script1.InnerHtml &= "&actualpage=" & ValoreRichiestaScript("actualpage")
            Script1.InnerHtml &= "&totalpage=" & ValoreRichiestaScript("totalpage")
            Script1.InnerHtml &= "&orddettaglio=" & ValoreRichiestaScript("orddettaglio")
            Script1.InnerHtml &= "&ordverso=" & ValoreRichiestaScript("ordverso")
            Script1.InnerHtml &= "&findnumerofattura=" & ValoreRichiestaScript("findnumerofattura")
            Script1.InnerHtml &= "&findcausale=" & ValoreRichiestaScript("findcausale")
            Script1.InnerHtml &= "&findclieint=" & ValoreRichiestaScript("findclieint")
            Script1.InnerHtml &= "&findcliefatt=" & ValoreRichiestaScript("findcliefatt")
            Script1.InnerHtml &= "&findcliesped=" & ValoreRichiestaScript("findcliesped")
            Script1.InnerHtml &= "&finddatacreazioneinizio=" & ValoreRichiestaScript("finddatacreazioneinizio")
            Script1.InnerHtml &= "&finddatacreazionefine=" & ValoreRichiestaScript("finddatacreazionefine")
            Script1.InnerHtml &= "&findinviomail=" & ValoreRichiestaScript("findinviomail")
            Script1.InnerHtml &= "&findstatopagamento=" & ValoreRichiestaScript("findstatopagamento")
            Script1.InnerHtml &= "&findesitopagamento=" & ValoreRichiestaScript("findesitopagamento")
            Script1.InnerHtml &= "&modalita=" & ValoreRichiestaScript("modalita")
            Script1.InnerHtml &= "&sezione=" & ValoreRichiestaScript("sezione")
            Script1.InnerHtml &= "&findindirizzospedizione=" & ValoreRichiestaScript("findindirizzospedizione")
            Script1.InnerHtml &= "&findstatofattele=" & ValoreRichiestaScript("findstatofattele")

            ' These three filters are sent only when their FILTAGGT flag is on; GetFlag returns
            ' False when the flag is missing.
            If ListaParametri.GetFlag("FILTAGGT_DATACREAZIONE", False) Then
                Script1.InnerHtml &= "&finddatacreazione=" & ValoreRichiestaScript("finddatacreazione")
            End If
            If ListaParametri.GetFlag("FILTAGGT_USERCREAZIONE", False) Then
                Script1.InnerHtml &= "&cercautcreazione=" & ValoreRichiestaScript("cercautcreazione")
            End If
            If ListaParametri.GetFlag("FILTAGGT_ASSOCIAZIONE", False) Then
                Script1.InnerHtml &= "&cercaassociazione=" & ValoreRichiestaScript("cercaassociazione")
            End If
            Script1.InnerHtml &= "&itaest=" & ValoreRichiestaScript("itaest")
            ' Closes the query string literal and adds the target container and the POST method as
            ' the other two arguments.
            Script1.InnerHtml &= "','" & Me.ClientID & "_" & DivContainer1.ID & "','POST');"
            Me.Controls.Add(Script1)

        Catch ex As Exception
            'Errore generico non classificato
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' A missing value becomes "" through &amp; "", and quotes and backslashes are escaped, e.g.
    ''' l'ordine becomes l\'ordine, so the value cannot end the quoted script string.
    ''' </summary>
    Private Function ValoreRichiestaScript(ByVal Nome As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Request(Nome) & "")
    End Function

End Class
