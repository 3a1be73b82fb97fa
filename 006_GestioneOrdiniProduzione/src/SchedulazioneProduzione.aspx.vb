Imports TelnoVan.Extensions
Imports Newtonsoft

Partial Public Class SchedulazioneProduzione
    Inherits System.Web.UI.UserControl

    Dim ListaParametri As System.Collections.Generic.Dictionary(Of String, String)
    Dim NumeroRigheAutocompletamento As Integer
    Dim NumeroDecimali As Integer

    ' formati numerici
    Dim FormatoDecimali As System.Globalization.NumberFormatInfo
    Dim StrFormatoDecimali As String
    Private ReadOnly FormatoNumJs As New System.Globalization.NumberFormatInfo() With {.NumberDecimalSeparator = ".", .NumberGroupSeparator = ""}

    ' classi di utilità per l'applicazione
    Dim FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Dim FunzioniCicliProduzione As PWKernel.FunzioniCicliProduzione
    Dim FunzioniOrdiniVendita As PWKernel.FunzioniOrdiniVendita
    Dim FunzioniProdotti As PWKernel.FunzioniProdotti
    Dim FunzioniLogistica As PWKernel.FunzioniLogistica
    Dim FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Dim FunzioniCalendario As PWKernel.FunzioniCalendario
    Dim FunzioniMagazzino As PWKernel.FunzioniMagazzino
    Dim FunzioniAttrezzature As PWKernel.FunzioniAttrezzature

    ' info e dati per la schedulazione
    Dim InfoSched As New StatoSched
    Dim CercaDataOrdA As Date
    Dim CercaDataOrdDa As Date
    Dim ListaLineeProd As List(Of String)
    Dim ListaCompletaLineeProd As List(Of String)
    Dim FiltroDaProg As String
    Dim ImpiantoCambiato As Boolean = False
    Dim GiorniRipropostaProgrammi As Integer = 0
    Dim CoeffDispUtente As CoeffUtente

    ' info per la apertura/salvataggio lockato
    Dim AbilitaModifica As Boolean = True

    ' informazioni relative ai prodotti
    Private HashProdotti As Dictionary(Of String, PWKernel.FunzioniProdotti.Prodotto) = New Dictionary(Of String, PWKernel.FunzioniProdotti.Prodotto)

    ' costanti

    ' filtri visualizzazione
    Private FiltriSalvati As Specialized.NameValueCollection

    ''' <summary>
    ''' These are the keys under which filters are read and saved for this screen. Renaming one
    ''' loses the values already saved under the old key.
    ''' </summary>
    Private ReadOnly NomiFiltri As String() = {
        "cercaimpianto",
        "visdataprogda",
        "visdataproga",
        "visspantemp",
        "cercadataprodda",
        "cercadataproda",
        "cercalineeprod",
        "vissettlav",
        "textfiltro",
        "modalitascheda"
    }

    Public Sub New()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        ' inserire qui il codice utente per inizializzare la pagina
        '
        Me.ID = "SchedulazioneProduzione"
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Login = CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin)
        Utility = New TelnoVan.TelnoVan(Login)
        Dim FrmInformazioni As String = ""

        Try

            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")

            InizializzaValori()

            ' Any missing or unknown azione, including the first load of the control, falls
            ' through to Case Else. That branch only builds the empty containers and fires the
            ' caricatabella request.
            Select Case (TryCast(Request("azione"), String) & "").Trim.ToLower
                Case "caricatabella", "passamodalitavisualizza", "passamodalitamodifica"
                    StampaTabella()

                    ' si controlla se ha delle informazioni da scrivere
                    FrmInformazioni = (TryCast(Request("informazioni"), String) & "").Trim
                    If FrmInformazioni <> "" Then
                        GeneraWindowInformazioni(Request("informazioni"))
                    End If

                Case "annullasched"
                    ' The confirmato value has three states. "true" carries out the reset, "false"
                    ' does nothing, and any other value, including a missing one, opens the
                    ' confirmation window that posts back with one of the two.
                    If (TryCast(Request("confermato"), String) & "") = "true" Then
                        InfoSched.ResetImpianto()
                        ImpiantoCambiato = True
                        StampaTabella()
                    ElseIf (TryCast(Request("confermato"), String) & "") <> "false" Then
                        GeneraWindowAnnullaSched()
                    End If

                Case "controllaimpianto"
                    ' devo verificare se ho cambiato impianto solo se sblocco correttamente quello precedentemente lockato
                    ' non appena cambio impianto faccio tabula rasa delle informazioni, senza fare checks
                    If (TryCast(Request("confermato"), String) & "") = "true" Then
                        InfoSched.ResetImpianto()
                        ImpiantoCambiato = True
                        StampaTabella()
                    ElseIf (TryCast(Request("confermato"), String) & "") <> "false" Then
                        ' The plant-change dialog is shown before any reset. The lock on the old
                        ' plant is kept until the answer arrives, because InizializzaValori skips
                        ' lock handling for controllaimpianto without confermato.
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_cambiaimpianto", Request, , Request("container1")))
                    End If

                Case "controllamodifica"
                    If (TryCast(Request("confermato"), String) & "") = "true" Then
                        Dim Rilancia As String

                        Rilancia = "app=" & Request("app")
                        Rilancia &= "&page=" & Request("page")

                        ' The query string is handed to GeneraUrl before azione is appended, so
                        ' passamodalitavisualizza is always the action that reaches the
                        ' transferred page.
                        GeneraUrl(Rilancia, True)

                        Rilancia &= "&azione=passamodalitavisualizza"

                        ' With preserveForm set to False, the posted form and query string are not
                        ' carried over. Only the values placed in Rilancia reach the target page.
                        Server.Transfer("ExecuteAjax.aspx?" & Rilancia, False)

                    ElseIf (TryCast(Request("confermato"), String) & "") <> "false" Then
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_cambiamodalitavis", Request, , Request("container1")))
                    End If

                Case "confermasched"
                    Dim ListaRisultato As List(Of String)
                    Dim FrmInformazioni2 As String

                    ' si confermano le modifiche
                    ListaRisultato = ConfermaSched(Nothing)

                    ' si resetta l'impianto e si ristampa la tabella
                    InfoSched.ResetImpianto()
                    ImpiantoCambiato = True
                    StampaTabella()

                    ' si controlla se ha delle informazioni da scrivere
                    If ListaRisultato.Count > 0 Then
                        FrmInformazioni2 = String.Join(",<br/>", ListaRisultato)
                        GeneraWindowInformazioni(FrmInformazioni2)
                    Else
                        GeneraWindowInformazioni("ok_confermasched")
                    End If

                Case "salvacrealistaprelievo"
                    ' ListaRisultato starts empty. When nothing was modified, Count is 0 and the
                    ' flow goes straight to the pick list, and ListaIdProgUtili stays empty too.
                    Dim ListaIdProgUtili As New List(Of Integer)
                    Dim ListaRisultato As New List(Of String)

                    ' attento che se non ho versioni attive, non entro nella procedura di conferma
                    If InfoSched.Modificato Then
                        ListaRisultato = ConfermaSched(ListaIdProgUtili)
                    End If

                    ' si resetta l'impianto e si ristampa la tabella
                    InfoSched.ResetImpianto()
                    ImpiantoCambiato = True
                    StampaTabella()

                    ' si controlla se ha delle informazioni da scrivere, altrimenti faccio l'elaborazione della lista prelievo direttamente qui
                    If ListaRisultato.Count > 0 Then
                        Dim FrmInformazioni2 As String

                        FrmInformazioni2 = String.Join(",<br/>", ListaRisultato)
                        GeneraWindowInformazioni(FrmInformazioni2)

                    Else
                        Dim ListaOperazioni As String

                        ' si ridireziona alla funzione di creazione della lista prelievo, passando l'array di programmi calcolato
                        ListaOperazioni = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("app")))
                        ListaOperazioni &= "&page=2" ' come scritto nel file index.aspx, questa è la pagina ListePrelievo
                        ListaOperazioni &= "&azione=crealistaprelievo"
                        ' This fragment ends the single-quoted JavaScript literal built below and
                        ' splices in an encodeURIComponent call evaluated in the browser. For ids
                        ' 12 and 15 the script reads
                        ' AjaxExecute('...&kprog='+encodeURIComponent('12,15')+'&provenienza=...').
                        ' The fragment depends on the single quotes around ListaOperazioni.
                        ListaOperazioni &= "&kprog='+encodeURIComponent('" & String.Join(",", ListaIdProgUtili) & "')+'"
                        ListaOperazioni &= "&provenienza=schedulazione"
                        ' Last requires InfoSched.Giorni to hold at least one day at this point.
                        ' An empty list throws, and the exception is only logged.
                        ListaOperazioni &= "&cercagiorno=" & System.Web.HttpUtility.UrlEncode(Me.InfoSched.Giorni.Last.Data)

                        GeneraUrl(ListaOperazioni, True, True)

                        Me.Controls.Add(New Web.UI.HtmlControls.HtmlGenericControl("script") With {.InnerHtml = "AjaxExecute('" & ListaOperazioni & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"})
                    End If

                Case "tornaadesktop"
                    TornaADesktop()

                Case Else
                    GeneraContainer()

            End Select

        Catch ex As Exception
            ' Exceptions are logged and not rethrown. The response carries whatever controls were
            ' added before the failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Reads saved filters and parameters, settles the plant and its edit lock, rebuilds or resets
    ''' the schedule state posted by the client, and works out the date windows. Every later step in
    ''' Page_Load relies on the fields set here.
    ''' </summary>
    Private Sub InizializzaValori()
        Dim CN As New System.Data.Odbc.OdbcConnection
        Dim DatiImpianto As String
        Dim ModOp As String
        Dim RecordLockImpianto As TelnoVan.TelnoVan.RecordLock

        Try
            CN.ConnectionString = Login.DBAziendaString
            CN.Open()

            ' recupera i dati dei filtri da utilizzare in questa pagina
            FiltriSalvati = TelnoVan.TelnoVan.RecuperaValoriSchermata(NomiFiltri, GetType(SchedulazioneProduzione).FullName, Login, Request, Session)
            ' The values just read are stored straight back, so the next request of the same
            ' screen starts from them.
            TelnoVan.TelnoVan.SalvaValoriSchermata(FiltriSalvati, GetType(SchedulazioneProduzione).FullName, Login, Session)

            ' recupera i parametri da utilizzare in questa applicazione
            ListaFunzioni = Utility.GetFunctions(Request("app"))
            ListaParametri = Utility.GetParameters(Request("app"))

            ' classi di utilità per l'applicazione
            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FunzioniCicliProduzione = New PWKernel.FunzioniCicliProduzione(Login)
            FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniLogistica = New PWKernel.FunzioniLogistica(Login)
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
            FunzioniCalendario = New PWKernel.FunzioniCalendario(Login)
            FunzioniMagazzino = New PWKernel.FunzioniMagazzino(Login)
            FunzioniAttrezzature = New PWKernel.FunzioniAttrezzature(Login)

            ' si imposta il formato decimali, dando la precedenza al parametro secondario rispetto a quello primario
            NumeroDecimali = 0
            ' The functions list is read second and overrides the parameters list. With
            ' NUMERODECIMALI 2 in parameters and 3 in functions, the result is 3. A non-numeric
            ' value makes Integer.Parse throw and stops the rest of the initialisation.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri("NUMERODECIMALI") & "").Trim <> "" Then
                NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni("NUMERODECIMALI") & "").Trim <> "" Then
                NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If

            ' verifica se è da disattivare la modifica degli ordini a schedulazione
            AbilitaModifica = Not ListaFunzioni.GetFlag("DISABILITASCHEDORD")

            ' Example: NumeroDecimali 3 gives "0.###", and 0 gives "0".
            StrFormatoDecimali = "0" & If(NumeroDecimali > 0, "." & String.Join("", Enumerable.Repeat("#", NumeroDecimali)), "")
            ' This format uses a comma as decimal separator for display. FormatoNumJs keeps a dot
            ' for values written into script.
            FormatoDecimali = New System.Globalization.NumberFormatInfo() With {.NumberDecimalSeparator = ",", .NumberGroupSeparator = ""}

            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") Then
                ' Only the presence of the key is checked. A non-numeric value throws here, and
                ' the default of 5 applies only when the key is absent.
                NumeroRigheAutocompletamento = CType(ListaParametri("RIGHEXAUTOCOMPLETAMENTO"), Integer)
            Else
                NumeroRigheAutocompletamento = 5
            End If

            ' recupera l'impianto da impostare se c'è (si imposta dell'utilità della pagina che possa essere linkato all'impianto selezionato)
            If FiltriSalvati("cercaimpianto").IsNotEmpty Then
                ImpiantoSel = FunzioniAnagrafiche.RecuperaImpiantoProduzione(CN, FiltriSalvati("cercaimpianto"))
                ' An empty Codice from the lookup means the saved plant was not found. The thrown
                ' key carries the code and ends the initialisation.
                If ImpiantoSel.Codice.IsEmpty Then
                    Throw New Exception("er_RecuperaImpiantoProduzione_" & FiltriSalvati("cercaimpianto"))
                End If
            End If

            ' recupera eventuali record bloccati per questo utente a questa sessione
            Dim LockUtenteImpianto As Boolean = False
            Dim ModOpImpianto As String = ""
            ' Lock handling is skipped only for controllaimpianto without an answer, so the old
            ' plant stays locked while the user decides.
            If Request("azione") <> "controllaimpianto" OrElse (Request("confermato") & "") <> "" Then
                If Request("oldimpianto").IsNotEmpty Then
                    DatiImpianto = Request("oldimpianto") & ""
                    RecordLockImpianto = FunzioniOrdiniProduzione.RecuperaLockImpiantoProduzione(CStr(DatiImpianto))
                    ' If this session held the lock on the old plant, LockUtenteImpianto later
                    ' reopens the new plant in edit mode as well.
                    If RecordLockImpianto.isLock AndAlso RecordLockImpianto.UserCode = Login.SessionID Then
                        LockUtenteImpianto = True
                    End If
                    ' si sblocca un eventuale record di impianto lockato (necessariamente NON PER QUESTA SESSIONE!!)
                    FunzioniOrdiniProduzione.SbloccaRecordImpiantoProduzione(False, Login.SessionID)
                ElseIf Request("oldimpianto") IsNot Nothing Then
                    ModOp = ListaFunzioni.GetString("MODDEFAULTSCHED")
                    Select Case ModOp
                        Case "MODIFICA"
                            ModOpImpianto = "MODIFICA"
                        Case "VISUALIZZA"
                            ModOpImpianto = ""
                        Case Else
                            ' se non ho dato indicazioni particolari ed il parametro di default indica modifica, ci provo
                            If ListaParametri.GetString("MODDEFAULTSCHED") = "MODIFICA" Then
                                ModOpImpianto = "MODIFICA"
                            End If
                    End Select
                End If
            End If

            ' With no plant or with editing disabled, ModalitaScheda is left at Nothing and any
            ' lock held by this session is released.
            If ImpiantoSel.Codice.IsNotEmpty AndAlso AbilitaModifica Then
                ' gestione della modalità scheda e dell'eventuale lockaggio del record qui:
                ' tenere presente che non posso avere impianti lockati non per questa sessione, in quanto solo uno è lockabile alla volta
                If LockUtenteImpianto OrElse Request("azione") = "passamodalitamodifica" Then
                    ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaImpiantoProduzione(ImpiantoSel.Codice, RecordLock, "MODIFICA")
                    ' se non sono riuscito ad impostare la modalità modifica (causa record lockato da altri), propone finestra di sblocco
                    If ModalitaScheda = 0 Then
                        LanciaWindowRecordBloccato(RecordLock)
                    End If
                    ' se sono nella procedura passamodalitamodifica, forzo la ristampa della tabella, resettando le informazioni di impianto
                    InfoSched.ResetImpianto()
                    ImpiantoCambiato = True
                ElseIf Request("azione") = "passamodalitavisualizza" Then
                    ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaImpiantoProduzione(ImpiantoSel.Codice, RecordLock, "VISUALIZZA")
                    ' forzo la ristampa della tabella, resettando le informazioni di impianto
                    InfoSched.ResetImpianto()
                    ImpiantoCambiato = True
                Else
                    ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaImpiantoProduzione(ImpiantoSel.Codice, RecordLock, ModOpImpianto)
                End If
            Else
                ModalitaScheda = Nothing
                FunzioniOrdiniProduzione.SbloccaRecordImpiantoProduzione(False, Login.SessionID)
            End If

            ' Nothing here is the default value, the same 0 tested above. A failed switch to edit
            ' mode therefore also discards the posted state.
            If ModalitaScheda = Nothing Then
                ImpiantoCambiato = True
                If Request("infosched").IsNotEmpty Then
                    Dim InfoSchedTmp As StatoSched

                    InfoSchedTmp = Json.JsonConvert.DeserializeObject(Of StatoSched)(Request("infosched"))

                    ' in caso non sia un impianto da modificare, verifico se siano cambiate le impostazioni di visualizzazione e mantengo questo settaggio nella mappa nuova delle informazioni
                    InfoSched.DaProgVisibile = InfoSchedTmp.DaProgVisibile

                End If

                ' resetto le info imposto relative allo schedulatore
                InfoSched.ResetImpianto()
            ElseIf Request("infosched").IsNotEmpty AndAlso ImpiantoSel.Codice.IsNotEmpty AndAlso ImpiantoCambiato = False Then
                InfoSched = Json.JsonConvert.DeserializeObject(Of StatoSched)(Request("infosched"))

                ' se tento di ricaricare un impianto non per questo, forzo il reset delle info impianto
                If InfoSched.Impianto <> ImpiantoSel.Codice Then
                    ImpiantoCambiato = True
                End If

                ' controlli di I° livello sull'integrità delle versioni di schedulazione
                If InfoSched.Impianto <> ImpiantoSel.Codice OrElse InfoSched.Impianto.IsEmpty Then
                    InfoSched.ResetImpianto()
                End If
            End If

            ' si tenta di utilizzare una data salvata nei filtri per visualizzazione programmi
            If FiltriSalvati("visdataprogda").IsNotEmpty AndAlso Utility.IsDate(FiltriSalvati("visdataprogda")) Then
                Me.VisSchedDataDa = FiltriSalvati("visdataprogda").DateFromString()
            End If
            If FiltriSalvati("visdataproga").IsNotEmpty AndAlso Utility.IsDate(FiltriSalvati("visdataproga")) Then
                Me.VisSchedDataA = FiltriSalvati("visdataproga").DateFromString()
            End If

            ' verifica del periodo di visualizzazione delle scritte
            Dim GGIdietro As Integer
            Dim GGAvanti As Integer

            If Not Me.VisSchedDataDa.IsValidDate Then
                ' Defaults without saved dates or parameters give Da = today minus 1 and A = Da
                ' plus 5, a six-day window. An A earlier than Da is also recomputed from Da.
                If Not ListaParametri.ContainsKey("DEFGGINDIETROSCHED") OrElse Not Integer.TryParse(ListaParametri("DEFGGINDIETROSCHED"), GGIdietro) Then
                    GGIdietro = 1
                End If
                If Me.VisSchedDataA.IsValidDate Then
                    Me.VisSchedDataDa = Me.VisSchedDataA.AddDays(-GGIdietro)
                Else
                    Me.VisSchedDataDa = System.DateTime.Today.AddDays(-GGIdietro)
                End If
            End If

            If Not Me.VisSchedDataA.IsValidDate OrElse Me.VisSchedDataA < Me.VisSchedDataDa Then
                If Not ListaParametri.ContainsKey("DEFGGAVANTISCHED") OrElse Not Integer.TryParse(ListaParametri("DEFGGAVANTISCHED"), GGAvanti) Then
                    GGAvanti = 5
                End If
                Me.VisSchedDataA = Me.VisSchedDataDa.AddDays(GGAvanti)
            End If

            ' si controllano gli estremi di eventuali programmi visualizzati a schermo:
            ' se sono fuori dagli estremi, si adeguano gli estremi della visualizzazione
            If InfoSched.DataInizio.IsValidDate AndAlso InfoSched.DataInizio < Me.VisSchedDataDa Then
                Me.VisSchedDataDa = InfoSched.DataInizio ' estensione della data da visualizzaione alla data di inizio dei programmi in schedulazione
            End If
            If InfoSched.DataFine.IsValidDate AndAlso InfoSched.DataFine > Me.VisSchedDataA Then
                Me.VisSchedDataA = InfoSched.DataFine ' estensione della data A visualizzaione alla data di fine dei programmi in schedulazione
            End If

            ' recupera le ore per schermata da visualizzare
            If Not Integer.TryParse(FiltriSalvati("visspantemp"), Me.OrePerSchermata) Then
                If Not ListaParametri.ContainsKey("DEFORESPAN") OrElse Not Integer.TryParse(CStr(ListaParametri("DEFORESPAN")), Me.OrePerSchermata) Then
                    Me.OrePerSchermata = 24
                End If
            End If

            ' data massima ricerca ordini
            If FiltriSalvati("cercadataproda").IsNotEmpty AndAlso Utility.IsDate(FiltriSalvati("cercadataproda")) Then
                Me.CercaDataOrdA = FiltriSalvati("cercadataproda").DateFromString()
            End If
            Dim IntervalloPropostaCarico As Integer
            If Not Me.CercaDataOrdA.IsValidDate Then
                ' The same DEFGGAVANTISCHED parameter is used as for the view window, but the
                ' fallback is 2 days, not 5. The count starts from VisSchedDataDa after any
                ' widening above.
                If Not ListaParametri.ContainsKey("DEFGGAVANTISCHED") OrElse Not Integer.TryParse(CStr(ListaParametri("DEFGGAVANTISCHED")), IntervalloPropostaCarico) Then
                    IntervalloPropostaCarico = 2
                End If
                Me.CercaDataOrdA = Me.VisSchedDataDa.AddDays(IntervalloPropostaCarico)
            End If

            ' si passa il filtro della data minima da evadere
            If FiltriSalvati("cercadataprodda").IsNotEmpty AndAlso Utility.IsDate(FiltriSalvati("cercadataprodda")) Then
                Me.CercaDataOrdDa = FiltriSalvati("cercadataprodda").DateFromString()
            End If

            If ImpiantoSel.Codice.IsNotEmpty Then
                ' se devo filtrare, metto nella lista solo quelle che hanno a che fare con l'impianto
                Me.ListaCompletaLineeProd = ImpiantoSel.LineaProduzione.Split({","}, StringSplitOptions.RemoveEmptyEntries).ToList()
                Me.ListaLineeProd = New List(Of String)(Me.ListaCompletaLineeProd)

                ' The line filter applies only when the plant has more than one line. Unknown
                ' names are ignored, and if none match, the full list is kept, so the filter can
                ' never leave the list empty.
                If Me.ListaLineeProd.Count > 1 AndAlso FiltriSalvati("cercalineeprod").IsNotEmpty Then
                    Dim ListaFiltrate As New List(Of String)

                    For Each LineaProdTemp As String In (FiltriSalvati("cercalineeprod") & "").Split({","}, StringSplitOptions.RemoveEmptyEntries)
                        If Not Me.ListaLineeProd.Contains(LineaProdTemp) Then
                            Continue For
                        End If
                        ListaFiltrate.Add(LineaProdTemp)
                    Next

                    ' modifica la lista delle linee PROD da visualizzare se non è nessuna
                    If ListaFiltrate.Count > 0 Then
                        Me.ListaLineeProd = ListaFiltrate
                    End If
                End If

                ' si caricano le info relative alle attrezzature univoche
                Dim SqlAttrImp As String
                Dim EnumAttrImp As IEnumerator(Of DataRow)

                SqlAttrImp = "SELECT ATTREZZO FROM dt_attr_impianti WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND IMPIANTO = '" & ImpiantoSel.Codice.Replace("'", "''") & "'"
                EnumAttrImp = Utility.GetIEnumerator(CN, SqlAttrImp)
                While EnumAttrImp.MoveNext
                    Dim AttrezzaturaCorrente As PWKernel.FunzioniAttrezzature.Attrezzatura

                    AttrezzaturaCorrente = FunzioniAttrezzature.RecuperaAttrezzatura(CN, CStr(EnumAttrImp.Current("ATTREZZO")))
                    ' An empty CodiceProdotto means the equipment record was not found. The throw
                    ' stops the remaining initialisation.
                    If AttrezzaturaCorrente.CodiceProdotto.IsEmpty Then
                        Throw New Exception("er_RecuperaAttrezzatura_" & EnumAttrImp.Current("ATTREZZO"))
                    End If

                    ' si rimappano gli attributi relativi allo stato standard dell'attrezzatura per poterli interpretare con facilità
                    ' se è bloccato l'utilizzo ha precedenza sugli altri checks
                    If AttrezzaturaCorrente.UtilizzoBloccato Then
                        InfoSched.StatoAttrImpianto = StatoAttr.NonDisponibile
                        Exit While
                    End If

                    Select Case AttrezzaturaCorrente.StatoAttrezzatura
                        Case PWKernel.FunzioniAttrezzature.StatoAttrezzatura.INSTALLAZIONE
                            If InfoSched.StatoAttrImpianto <> StatoAttr.NecessitaVerifica Then
                                ' se c'era "NecessitaVerifica" rimane così
                                InfoSched.StatoAttrImpianto = StatoAttr.Disponibile
                            End If
                        Case PWKernel.FunzioniAttrezzature.StatoAttrezzatura.PERVERIFICA, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.PERPULIZIA, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.INARRIVO, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.NONATTIVO, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.ORDINATO, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.GIACENZA, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.SINISTRO, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.STOCCATA
                            InfoSched.StatoAttrImpianto = StatoAttr.NecessitaVerifica

                        Case PWKernel.FunzioniAttrezzature.StatoAttrezzatura.PERMANUTENZIONE, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.INMANUTENZIONE, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.SMALTITO, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.OBSOLETO, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.AVVARIA, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.GUASTA, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.FINEVITA, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.CONTAMINATA, PWKernel.FunzioniAttrezzature.StatoAttrezzatura.Manut_STRAORDINARIA
                            InfoSched.StatoAttrImpianto = StatoAttr.NonDisponibile
                            Exit While

                    End Select
                End While
            Else
                ' se non ho un impianto da visualizzare, azzero la lista delle linee prod. da visualizzare
                Me.ListaLineeProd = New List(Of String)
            End If

            ' recupero il parametro che indica se nella visualizzazione devo avere solo giorni lavorativi o tutti i giorni
            If FiltriSalvati("vissettlav").IsEmpty OrElse Not Boolean.TryParse(FiltriSalvati("vissettlav"), Me.VisualizzaSoloLavorativi) Then
                If Not ListaParametri.ContainsKey("DEFVISSOLOLAV") OrElse Not Boolean.TryParse(ListaParametri("DEFVISSOLOLAV"), Me.VisualizzaSoloLavorativi) Then
                    Me.VisualizzaSoloLavorativi = False
                End If
            End If

            ' eventuale filtro dei programmi per la visualizzazione
            Me.FiltroDaProg = FiltriSalvati("textfiltro")

            ' eventuale numero di giorni a cui riproporre programmi originabili ma non in stato chiuso né bloccato
            Me.GiorniRipropostaProgrammi = ListaParametri.GetInt("SPROGRAMMAZIONE_GIORNI")

            ' si individua il parametro di visualizzazione della schedulazione: in base a questo verrà visualizzata o meno l'efficienza o il numero di risorse utente occupate a schedulazione
            Select Case ListaParametri.GetString("PARAMVISSCHED")
                Case "effi"
                    Me.CoeffDispUtente = CoeffUtente.Efficienza
                Case Else
                    Me.CoeffDispUtente = CoeffUtente.NumOperai
            End Select

            ' chiude la connessione al DBMS
            CN.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' The connection is closed even when an exception was logged. Fields not reached
            ' before the failure keep their defaults.
            If CN.State <> ConnectionState.Closed Then
                CN.Close()
            End If
        End Try

    End Sub

    Private Sub GeneraContainer()
        Try

            ' The three DIV ids must match the container names sent below, which are prefixed with
            ' this control's ClientID. Page_Init fixes the ID so that the prefix stays the same
            ' across AJAX requests.
            Me.Controls.Add(New Web.UI.HtmlControls.HtmlGenericControl("DIV") With {.ID = "Container1"})
            Me.Controls.Add(New Web.UI.HtmlControls.HtmlGenericControl("DIV") With {.ID = "Container2"})
            Me.Controls.Add(New Web.UI.HtmlControls.HtmlGenericControl("DIV") With {.ID = "Container3"})
            Dim StrScript As String

            StrScript = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
            StrScript &= "&page=" & System.Web.HttpUtility.UrlEncode(Request("page"))
            StrScript &= "&azione=caricatabella"
            StrScript &= "&container1=" & Me.ClientID & "_Container1"
            StrScript &= "&container2=" & Me.ClientID & "_Container2"
            StrScript &= "&container3=" & Me.ClientID & "_Container3"

            Me.Controls.Add(New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT") With {.InnerHtml = "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(StrScript) & "','" & Me.ClientID & "_Container1','POST');"})

            ' cancella eventuali dati relativi ai filtri caricati da sessione per poter favorire l'utilizzo delle impostazioni di default come base di ripristino
            TelnoVan.TelnoVan.SalvaValoriSchermata(New Specialized.NameValueCollection, GetType(SchedulazioneProduzione).FullName, Login, Session)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
