' Transfers a comma-separated list of supplier invoices into general accounting, one invoice per
' ODBC transaction on a dedicated company-database connection. Lookup tables for VAT treatments,
' purchase and accounting causals, nations and VAT registers are read once from the caller's
' connection. Each invoice header is then reloaded and validated, may get a new accounting causal
' and protocol, has its due dates regenerated and linked, and is written through
' PegasoWeb_Transf_DatiFor. When a task key is given, progress and a per-invoice outcome go to the
' job monitor on the system connection. A failing invoice is rolled back and logged, and the next
' one is processed.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniAnagraficheCoge
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniPianoConti
Imports PWKernel.FunzioniScadenziari
Imports TelnoVan.ExtensionsDate

Partial Public Class FunzioniContabilita


#Region "Trasferimento in contabilità PWWEB"
    ''' <summary>
    ''' Returns True once the loop has run, even if single invoices failed. It returns False only
    ''' when something outside the per-invoice handling throws, such as opening the connection,
    ''' loading the lookup tables or the first job-monitor update; Errore is set only for monitor
    ''' failures. DBDataRead serves lookups outside the transactions and DBSys the job monitor.
    ''' ListaChiaviFatt holds invoice keys such as "12,15,20", and a ChiaveTask of 0 or less turns
    ''' monitoring off.
    ''' </summary>
    Private Function PegasoWeb_TransfFor(ByRef DBDataRead As OdbcConnection, ByRef DBSys As OdbcConnection, _
                                         ByVal ListaChiaviFatt As String, _
                                         ByRef Errore As String, ByVal UtenteNotifica As String, _
                                         ByVal ChiaveTask As Integer) As Boolean
        Dim ok As Boolean
        Dim QTemp As String = ""
        ' Separate connection built from Login.DBAziendaString; every transaction and every write
        ' for an invoice runs on it, so the caller's DBDataRead stays outside the transactions.
        Dim DBDataReadOdbc As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing
        Try
            DBDataReadOdbc.ConnectionString = Login.DBAziendaString
            DBDataReadOdbc.Open()

            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Me.Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Me.Login)
            Dim FunzioniModalitaPagamento As New FunzioniModalitaPagamento(Me.Login)
            Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Me.Login)
            Dim FunzioniElementi As New FunzioniElementi(Me.Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Me.Login)
            ' Supplier-invoice management parameters; only NUMPROTOCOLLO is read here, and it
            ' chooses which date supplies the year for the protocol uniqueness check.
            Dim HashParamsCont As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureFornitore", "", True)

            ' These lookup tables are loaded once per call and shared by every invoice in the
            ' list; changes made to them in the database during the loop are not seen.
            Dim HashAssoggettamentoFiscale As SortedList = Me.FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBDataRead)
            Dim HashCausaliAcq As SortedList = Me.FunzioniAnagrafiche.RecuperaHashCausaliAcquisto(DBDataRead)
            Dim HashNazioni As SortedList = Me.FunzioniAnagrafiche.RecuperaHashNazioni(DBDataRead)
            Dim HashRegIva As Generic.Dictionary(Of String, FunzioniAnagrafiche.RegistroIVA) = Me.FunzioniAnagrafiche.RecuperaHashRegIva(DBDataRead, "")
            Dim HashCausContabili As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleContabile) = Me.FunzioniAnagrafiche.RecuperaHashCausaliContabili(DBDataRead)

            ' Cache of supplier records keyed by trimmed element code, so a supplier that appears
            ' several times in the list is read only once per call.
            Dim HashClientiFatturazione As New Hashtable
            Dim ObjClienteFatturazione As New FunzioniElementi.AnagraficaElementi
            Dim ObjLocaEst As FunzioniAnagrafiche.LocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.Nessuno
            Dim ObjNazione As New FunzioniAnagrafiche.Nazione
            Dim ObjCausaleAcquisto As New FunzioniAnagrafiche.CausaleAcquisto
            Dim ObjCausaleContabile As New FunzioniAnagrafiche.CausaleContabile
            Dim CauscontNew As String = ""
            Dim CauscontFound As String = ""
            Dim CausContPresente As Boolean = False
            Dim objFattura As New FunzioniFattureFornitore.TestataFatturaFornitore
            Dim AppImposte As ArrayList = Nothing
            Dim objassoggettamentofiscale As New FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim objModalitaPagamentoT As New FunzioniModalitaPagamento.ModalitaPagamento
            Dim CommandOdbcOut As OdbcCommand = Nothing
            Dim ObjectOut As Object = Nothing
            ' Count of committed invoices, reported to the job monitor as processed-total.
            Dim NumeroFattureElaborate As Integer = 0
            Dim StatoPresenzaFattElettronica As FunzioniAnagraficheCoge.StatoPresenzaFattEle = PWKernel.FunzioniAnagraficheCoge.StatoPresenzaFattEle.NonImpostato

            ' An empty or Nothing list skips all work and the method still returns True.
            If If(ListaChiaviFatt, "").Trim() <> "" Then
                If ChiaveTask > 0 Then
                    ' Initial progress is "0-n", where n counts every comma-separated piece,
                    ' including the empty and "null" pieces that the loop skips; "12,,15" reports
                    ' 0-3 although only two invoices can be processed. A failure here is outside
                    ' the inner handler and aborts the whole call.
                    If FunzioniPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, NumeroFattureElaborate & "-" & If(ListaChiaviFatt, "").Trim().Split(",").Count, "") = False Then
                        Errore = "er_aggJobMonitorState"
                        Throw New Exception("er_aggJobMonitorState")
                    End If
                End If

                For Each ChiaveFatt In If(ListaChiaviFatt, "").Trim().Split(",")
                    Dim ParamList As New List(Of TelnoVan.Exceptions.JobInfoParam)

                    ' Blank entries and the literal text "null" are skipped without any monitor
                    ' message. Any other text must parse as an integer, otherwise Integer.Parse
                    ' throws and the entry is handled as a generic error.
                    If If(ChiaveFatt, "").Trim() <> "" AndAlso If(ChiaveFatt, "").Trim() <> "null" Then
                        Try
                            ' Each invoice gets its own transaction, and the per-invoice state
                            ' below is reset so nothing from the previous invoice carries over
                            ' into this one.
                            Trans = DBDataReadOdbc.BeginTransaction()
                            ObjLocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.Nessuno
                            StatoPresenzaFattElettronica = FunzioniAnagraficheCoge.StatoPresenzaFattEle.NonImpostato
                            CausContPresente = False
                            AppImposte = Nothing

                            ' The next registration number is the highest NUMREG in dt_coge_lg
                            ' plus one, read inside the transaction; an empty table gives DBNull
                            ' and keeps 1. With a maximum of 57, the value passed on is 58.
                            Dim NumeroRegUtilizzato As Integer = 1
                            QTemp = "SELECT MAX(NUMREG) FROM dt_coge_lg"
                            CommandOdbcOut = New OdbcCommand(QTemp, DBDataReadOdbc, Trans)
                            ObjectOut = CommandOdbcOut.ExecuteScalar()
                            If Not ObjectOut Is DBNull.Value Then
                                NumeroRegUtilizzato = Integer.Parse(ObjectOut) + 1
                            End If

                            objFattura = FunzioniFattureFornitore.RecuperaTestataFatturaFornitore(DBDataReadOdbc, Trans, Integer.Parse(If(ChiaveFatt, "").Trim()))
                            ' A key of 0 or less means the header was not found, so only the
                            ' requested key can go into the message parameters.
                            If objFattura.Chiave <= 0 Then
                                ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("CHIAVEFATTURA", Integer.Parse(If(ChiaveFatt, "").Trim())))
                                Throw New TelnoVan.Exceptions.JobException("er_RecuperaTestataFatturaFornitore", ParamList)
                            Else
                                ' Number, date and key accumulate in ParamList, which every later
                                ' error and the final OK message carry.
                                ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("NUMEROFATTURA", objFattura.Numero))
                                ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("DATAFATTURA", objFattura.Data.ToDateString))
                                ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("CHIAVEFATTURA", objFattura.Chiave))

                                Dim totaliforzati As Boolean = False
                                Dim eseguitouddcoan As Boolean = False
                                ' Each flag is True when the header reports that step as not yet
                                ' done. If either flag is True, the header is updated with those
                                ' flags and then reloaded, so the rest of the method works on the
                                ' refreshed values.
                                If objFattura.TotaliForzati = False Then
                                    totaliforzati = True
                                End If
                                If objFattura.EseguitoSUddCoan = False Then
                                    eseguitouddcoan = True
                                End If
                                If totaliforzati = True OrElse eseguitouddcoan = True Then
                                    If FunzioniFattureFornitore.AggiornaTestataFatturaFornitore(DBDataReadOdbc, Trans, DBDataRead, Integer.Parse(If(ChiaveFatt, "").Trim()), False, "transfercontabilita", True, False, totaliforzati, eseguitouddcoan) = False Then
                                        Throw New TelnoVan.Exceptions.JobException("er_AggiornaTestataFatturaFornitore", ParamList)
                                    End If
                                    objFattura = FunzioniFattureFornitore.RecuperaTestataFatturaFornitore(DBDataReadOdbc, Trans, Integer.Parse(If(ChiaveFatt, "").Trim()))
                                    If objFattura.Chiave <= 0 Then
                                        Throw New TelnoVan.Exceptions.JobException("er_RecuperaTestataFatturaFornitore", ParamList)
                                    End If
                                End If
                                ' A positive notification key means the invoice came with an
                                ' electronic invoice; this state feeds the causal lookup below.
                                If objFattura.ChiaveNotifica > 0 Then
                                    StatoPresenzaFattElettronica = FunzioniAnagraficheCoge.StatoPresenzaFattEle.Si
                                Else
                                    StatoPresenzaFattElettronica = FunzioniAnagraficheCoge.StatoPresenzaFattEle.NonImpostato
                                End If


                                ' The payment method must exist; an empty code coming back means
                                ' it was not found.
                                objModalitaPagamentoT = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBDataRead, If(objFattura.ModalitaPagamento, "").Trim(), False)
                                If If(objModalitaPagamentoT.Codice, "").Trim() = "" Then
                                    ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("MODPAG", If(objFattura.ModalitaPagamento, "").Trim()))
                                    Throw New TelnoVan.Exceptions.JobException("er_RecuperaModalitaPagamento", ParamList)
                                End If


                                ' The supplier code is mandatory; a missing one is raised at
                                ' ErrorNotify level instead of the default level used by the other
                                ' errors.
                                If If(objFattura.CodiceElemento, "").Trim() <> "" Then
                                    If HashClientiFatturazione.ContainsKey(If(objFattura.CodiceElemento, "").Trim()) Then
                                        ObjClienteFatturazione = HashClientiFatturazione(If(objFattura.CodiceElemento, "").Trim())
                                    Else
                                        ObjClienteFatturazione = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, If(objFattura.CodiceElemento, "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                                        If If(ObjClienteFatturazione.Codice, "").Trim() = "" Then
                                            ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("CODELEMENTO", If(objFattura.CodiceElemento, "").Trim()))
                                            Throw New TelnoVan.Exceptions.JobException("er_PrelevaAnagraficaElementi", ParamList)
                                        End If
                                        HashClientiFatturazione.Add(If(objFattura.CodiceElemento, "").Trim(), ObjClienteFatturazione)
                                    End If
                                Else
                                    Throw New TelnoVan.Exceptions.JobException("er_vuoto_objFattura.ClienteFatturazione", ParamList, TelnoVan.TelnoVan.jobResultLevel.ErrorNotify)
                                End If

                                ' recupera dati nazione del cliente
                                If ObjClienteFatturazione.Nazione = Login.NazioneAzienda Then
                                    ObjLocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.Locale
                                Else
                                    ' A supplier in the company's own nation is Locale without any
                                    ' lookup. Other suppliers are classified by their nation: a
                                    ' code of 0 or less counts as not found, an EU nation gives
                                    ' Cee and any other nation gives ExtraCee.
                                    ObjNazione = HashNazioni(ObjClienteFatturazione.Nazione.ToString)
                                    If ObjNazione.Codice <= 0 Then
                                        ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("NAZIONE", ObjClienteFatturazione.Nazione))
                                        Throw New TelnoVan.Exceptions.JobException("er_RecuperaNazione", ParamList)
                                    Else
                                        If ObjNazione.UE = True Then
                                            ObjLocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.Cee
                                        Else
                                            ObjLocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.ExtraCee
                                        End If
                                    End If
                                End If

                                ' ContainsKey is checked first because the SortedList indexer
                                ' returns Nothing for a missing key; the causal that is found must
                                ' also have a non-empty code.
                                If HashCausaliAcq.ContainsKey(objFattura.Causale) = False Then
                                    ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSALE", objFattura.Causale))
                                    Throw New TelnoVan.Exceptions.JobException("er_hashCausali", ParamList)
                                End If
                                ObjCausaleAcquisto = HashCausaliAcq(objFattura.Causale)
                                If If(ObjCausaleAcquisto.Codice, "").Trim() = "" Then
                                    ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSALE", objFattura.Causale))
                                    Throw New TelnoVan.Exceptions.JobException("er_objCausaleA", ParamList)
                                End If

                                ' The accounting causal starts as the one on the invoice and may
                                ' be replaced by a configured causal when a tax line is
                                ' VAT-exempt.
                                CauscontNew = If(objFattura.CausCont, "").Trim()
                                AppImposte = FunzioniFattureFornitore.RecuperaListaCoGeImposteFat(DBDataReadOdbc, Trans, objFattura.Chiave)
                                If Not AppImposte Is Nothing AndAlso AppImposte.Count > 0 Then
                                    ' Tax lines are scanned in order. The first line whose VAT
                                    ' code maps to a treatment flagged NoIva, and for which a
                                    ' causal is configured (by purchase causal type, supplier,
                                    ' location and e-invoice state), decides, and the scan stops.
                                    ' CausContPresente is set only if that causal differs from the
                                    ' invoice's own, so an equal causal causes no header rewrite.
                                    For Each TmpRiga In AppImposte
                                        Dim ObjImposta As FunzioniFattureFornitore.CoGeImposteFat = TmpRiga
                                        If If(ObjImposta.CodIva, "").Trim() <> "" Then
                                            objassoggettamentofiscale = HashAssoggettamentoFiscale(If(ObjImposta.CodIva, "").Trim())
                                            If If(objassoggettamentofiscale.Codice, "").Trim() <> "" AndAlso objassoggettamentofiscale.NoIva = True Then
                                                CauscontFound = Me.FunzioniAnagrafiche.RecuperaCodiceCausaleContDaConf(DBDataRead, PWKernel.FunzioniAnagrafiche.TipoCausale.Acquisto, If(CStr(ObjCausaleAcquisto.TipoCausale), "").Trim(), If(ObjClienteFatturazione.Codice, "").Trim(), ObjLocaEst, StatoPresenzaFattElettronica, True)
                                                If If(CauscontFound, "").Trim() <> "" Then
                                                    CauscontNew = If(CauscontFound, "").Trim()
                                                    If If(CauscontNew, "").Trim() <> If(objFattura.CausCont, "").Trim() Then
                                                        CausContPresente = True
                                                    End If
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                End If

                                ' The chosen causal, original or replaced, must exist among the
                                ' accounting causals with a non-empty code; an empty invoice
                                ' causal with no replacement fails here.
                                If HashCausContabili.ContainsKey(If(CauscontNew, "").Trim()) = False Then
                                    ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSALE", If(CauscontNew, "").Trim()))
                                    Throw New TelnoVan.Exceptions.JobException("er_hashCausaliCont", ParamList)
                                End If
                                ObjCausaleContabile = HashCausContabili(If(CauscontNew, "").Trim())
                                If If(ObjCausaleContabile.Codice, "").Trim() = "" Then
                                    ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSALE", If(CauscontNew, "").Trim()))
                                    Throw New TelnoVan.Exceptions.JobException("er_RecuperaCausaleContabile", ParamList)
                                End If

                                ' The protocol is recalculated and the header rewritten with the
                                ' new causal and protocol only when the causal has changed.
                                If CausContPresente = True Then
                                    Dim AppStringListAbblist As ArrayList = Nothing
                                    Dim NumprotocolloCont As String = ""

                                    ' A causal without an automatic counter clears the protocol.
                                    ' With an automatic counter, a non-empty calculated number is
                                    ' checked for uniqueness and then stored in the counter. An
                                    ' empty calculated number skips both steps and is written as
                                    ' empty.
                                    If ObjCausaleContabile.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then

                                        NumprotocolloCont = CalcolaNumProtocollo(DBDataReadOdbc, Trans, ObjCausaleContabile, objFattura.DataRegistrazione, "", 0, "", True, False, AppStringListAbblist, "")
                                        If If(NumprotocolloCont, "").Trim() <> "" Then
                                            ' The year for the uniqueness check and the counter
                                            ' date come from the document date when NUMPROTOCOLLO
                                            ' is empty or "datafattura". They come from the
                                            ' registration date when it is "dataregistrazione",
                                            ' and from the document date for any other value or a
                                            ' missing key. The year is the first four characters
                                            ' of the date's text form.
                                            If HashParamsCont.ContainsKey("NUMPROTOCOLLO") AndAlso (HashParamsCont("NUMPROTOCOLLO") = "" OrElse HashParamsCont("NUMPROTOCOLLO") = "datafattura") Then
                                                '12/12/2016: spostata controllo del protocollo univoco qui perchè nella funzione di CalcolaNumProtocollo() ora si richiama la funzione che inserisce il contatore come se fosse l'ultimo disponibile!
                                                If ControllaProtocolloUnivoco(DBDataReadOdbc, Trans, NumprotocolloCont, ObjCausaleContabile.CodContatoreNumProto, CInt(objFattura.Data.ToString.Substring(0, 4)), "DATADOC", 0) = False Then
                                                    Throw New TelnoVan.Exceptions.JobException("er_ControllaProtocolloUnivocoIntra", ParamList)
                                                Else
                                                    If SettaContatoreProtocollo(DBDataReadOdbc, Trans, ObjCausaleContabile.CodContatoreNumProto, NumprotocolloCont, objFattura.Data) = False Then
                                                        ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("CODCONT", ObjCausaleContabile.CodContatoreNumProto))
                                                        Throw New TelnoVan.Exceptions.JobException("er_SettaContatoreProtocollo", ParamList)
                                                    End If
                                                End If
                                            ElseIf HashParamsCont.ContainsKey("NUMPROTOCOLLO") AndAlso HashParamsCont("NUMPROTOCOLLO") = "dataregistrazione" Then
                                                If ControllaProtocolloUnivoco(DBDataReadOdbc, Trans, NumprotocolloCont, ObjCausaleContabile.CodContatoreNumProto, CInt(objFattura.DataRegistrazione.ToString.Substring(0, 4)), "DATAREGISTRAZIONE", 0) = False Then
                                                    Throw New TelnoVan.Exceptions.JobException("er_ControllaProtocolloUnivocoIntra", ParamList)
                                                Else
                                                    If SettaContatoreProtocollo(DBDataReadOdbc, Trans, ObjCausaleContabile.CodContatoreNumProto, NumprotocolloCont, objFattura.DataRegistrazione) = False Then
                                                        ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("CODCONT", ObjCausaleContabile.CodContatoreNumProto))
                                                        Throw New TelnoVan.Exceptions.JobException("er_SettaContatoreProtocollo", ParamList)
                                                    End If
                                                End If
                                            Else
                                                'In caso di dubbi, perchè magari qualche bozza non è ancora stata aggiornata, è meglio aggiungere direttamente il protocollo come se fosse l'ultimo utilizzabile
                                                If ControllaProtocolloUnivoco(DBDataReadOdbc, Trans, NumprotocolloCont, ObjCausaleContabile.CodContatoreNumProto, CInt(objFattura.Data.ToString.Substring(0, 4)), "DATADOC", 0) = False Then
                                                    Throw New TelnoVan.Exceptions.JobException("er_ControllaProtocolloUnivocoIntra", ParamList)
                                                Else
                                                    If SettaContatoreProtocollo(DBDataReadOdbc, Trans, ObjCausaleContabile.CodContatoreNumProto, NumprotocolloCont, objFattura.Data) = False Then
                                                        ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("CODCONT", ObjCausaleContabile.CodContatoreNumProto))
                                                        Throw New TelnoVan.Exceptions.JobException("er_SettaContatoreProtocollo", ParamList)
                                                    End If
                                                End If

                                            End If
                                        End If
                                    Else
                                        NumprotocolloCont = ""
                                    End If

                                    ' Rewrites the header keeping every reloaded field except the
                                    ' protocol, the accounting causal and the counter code, then
                                    ' reloads it so the protocol check below sees the stored
                                    ' values.
                                    If FunzioniFattureFornitore.ModificaTestataFatturaFornitore(DBDataReadOdbc, Trans, DBDataRead, objFattura.Chiave, objFattura.Numero, objFattura.Data, NumprotocolloCont, objFattura.Valuta, objFattura.Cambio, objFattura.DataRegistrazione, _
                                                             objFattura.ModalitaPagamento, objFattura.EsenzioneIva, objFattura.BolloVirtuale, objFattura.Cig, objFattura.Cup, objFattura.IdSdi, objFattura.BancaAppPag, objFattura.BancaFornitore, objFattura.DataCompetenza, CauscontNew, objFattura.BancaAppForz, If(ObjCausaleContabile.CodContatoreNumProto, "").Trim(), _
                                                             HashParamsCont, objFattura.FattDaRice, objFattura.Riferimenti, objFattura.DataFattDaRice, False) = False Then
                                        Throw New TelnoVan.Exceptions.JobException("er_ModificaFattura", ParamList)
                                    End If
                                    objFattura = FunzioniFattureFornitore.RecuperaTestataFatturaFornitore(DBDataReadOdbc, Trans, objFattura.Chiave)
                                    If objFattura.Chiave <= 0 Then
                                        Throw New TelnoVan.Exceptions.JobException("er_RecuperaTestataFatturaFornitore", ParamList)
                                    End If

                                End If

                                'controllo se è obbligatorio l'inserimento del protocollo sulle fatture
                                If ObjCausaleContabile.ObbProtocollo Then
                                    ' When the causal demands a protocol, an empty one stops this
                                    ' invoice at ErrorNotify level; this also catches an automatic
                                    ' counter that produced no number.
                                    If If(objFattura.Protocollo, "").Trim() = "" Then
                                        Throw New TelnoVan.Exceptions.JobException("er_impostaprotocollofat", ParamList, TelnoVan.TelnoVan.jobResultLevel.ErrorNotify)
                                    End If
                                End If

                                '15/01/2019: trasferisco sempre le scadenze se lo scadenziario è attivo, anche se non è stato pagato nulla
                                '            l'utente ha chiamato per chiedere di trasferire sempre tutte le fatture senza alcuna differenza
                                Dim SenzaScadenzeDaTrasf As Boolean = True
                                ' Due dates count as untouched only if none has a payment progress
                                ' other than "N" and none has a reminder level above 0; a single
                                ' touched due date keeps the existing list as it is.
                                Dim ScadenzeApp As ArrayList = FunzioniScadenziari.PrelevaScadenzeFattura(DBDataReadOdbc, Trans, objFattura.Chiave, TipoScadenziario.Fornitore)
                                For Each ScadenzaR In ScadenzeApp
                                    Dim Scad As FunzioniScadenziari.Scadenza = ScadenzaR
                                    If Scad.AvanzamentoPagamento <> "N" OrElse Scad.LivelloSoll > 0 Then SenzaScadenzeDaTrasf = False : Exit For
                                Next
                                ' Due dates are regenerated only for causals that use them, and
                                ' only when all of them are untouched, so partly paid schedules
                                ' are kept.
                                If ObjCausaleContabile.UtilizzaScadenze Then
                                    If SenzaScadenzeDaTrasf Then
                                        If FunzioniScadenziari.InserisciScadenziario(DBDataRead, DBDataReadOdbc, Trans, objFattura.Chiave, TipoScadenziario.Fornitore) = False Then
                                            Throw New TelnoVan.Exceptions.JobException("er_InserisciScadenziarioFatturaFornitore", ParamList)
                                        End If
                                    End If
                                End If

                                ' Writes the accounting registration using the shared lookup
                                ' tables and the precomputed registration number. A result of 0 or
                                ' less is a failure; a positive value is the registration number
                                ' used from here on.
                                Dim NumRegIns As Integer = PegasoWeb_Transf_DatiFor(DBDataReadOdbc, Trans, DBDataRead, objFattura, HashCausaliAcq, HashAssoggettamentoFiscale, HashNazioni, HashRegIva, ObjClienteFatturazione, NumeroRegUtilizzato, ObjCausaleAcquisto, ObjCausaleContabile, ChiaveTask, ParamList)
                                If NumRegIns <= 0 Then
                                    Throw New TelnoVan.Exceptions.JobException("er_PegasoWeb_TransfFor", ParamList)
                                Else
                                    ' Marks the invoice as sent to accounting; for an electronic
                                    ' invoice, the accounting state and the registration number
                                    ' are then stored on its notification.
                                    If FunzioniFattureFornitore.SettaFlagSentContabilita(DBDataReadOdbc, Trans, objFattura.Chiave, True) = False Then
                                        Throw New TelnoVan.Exceptions.JobException("er_SettaFlagSentContabilita", ParamList)
                                    End If
                                    If objFattura.ChiaveNotifica > 0 Then
                                        If FunzioniFattureFornitore.AggiornaStatoCoGeFatturaElettronica(DBDataReadOdbc, Trans, objFattura.ChiaveNotifica, True, NumRegIns) = False Then
                                            ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("KNOTIF", objFattura.ChiaveNotifica))
                                            Throw New TelnoVan.Exceptions.JobException("er_AggiornaStatoCoGeFatturaElettronica_KNOTIF", ParamList)
                                        End If
                                    End If

                                    'leghiamo le scadenze alla registrazione contabile
                                    If ObjCausaleContabile.UtilizzaScadenze Then
                                        ' After regeneration the list is read again, because the
                                        ' one loaded earlier is stale; every due date is then
                                        ' linked to the new registration. Without regeneration,
                                        ' the earlier list is the one that gets linked.
                                        If SenzaScadenzeDaTrasf Then ScadenzeApp = FunzioniScadenziari.PrelevaScadenzeFattura(DBDataReadOdbc, Trans, objFattura.Chiave, TipoScadenziario.Fornitore)
                                        If ScadenzeApp.Count > 0 Then
                                            For Each ScadenzaR In ScadenzeApp
                                                Dim Scad As FunzioniScadenziari.Scadenza = ScadenzaR
                                                If FunzioniScadenziari.LegaScadenzaAKRegContabile(DBDataReadOdbc, Trans, Scad.Chiave, NumRegIns) = False Then
                                                    ParamList.Add(New TelnoVan.Exceptions.JobInfoParam("SCAD", Scad.Chiave))
                                                    Throw New TelnoVan.Exceptions.JobException("er_LegaScadenzaAKRegContabile", ParamList)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If

                            End If

                            ' The commit makes this invoice final before the counter moves on; a
                            ' monitor failure after this point goes to the inner catch and cannot
                            ' undo the commit.
                            Trans.Commit()
                            NumeroFattureElaborate += 1
                            If ChiaveTask > 0 Then
                                If FunzioniPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, NumeroFattureElaborate & "-" & If(ListaChiaviFatt, "").Trim().Split(",").Count, "") = False Then
                                    Errore = "er_aggJobMonitorState"
                                    Throw New Exception("er_aggJobMonitorState")
                                End If
                                ' The OK message carries the number, date and key gathered in
                                ' ParamList.
                                If FunzioniPegasoWeb.InserisciJobMonitorInfo(DBSys, Nothing, ChiaveTask, TelnoVan.TelnoVan.jobResultType.OKresult, "ok_transf", ParamList, TelnoVan.TelnoVan.jobResultLevel.ErrorNotify) <= 0 Then
                                    Throw New Exception("er_InserisciJobMonitorInfo")
                                End If
                            End If

                        Catch ex As Exception
                            ' The outcome is recorded per invoice. A JobException supplies its own
                            ' type, message, parameters and level; any other exception becomes a
                            ' generic KO error with no parameters. A failure while recording is
                            ' only logged, so it never stops the loop.
                            If ChiaveTask > 0 Then
                                Try
                                    If TypeOf (ex) Is TelnoVan.Exceptions.JobException Then
                                        Dim ex2 As TelnoVan.Exceptions.JobException = ex
                                        If FunzioniPegasoWeb.InserisciJobMonitorInfo(DBSys, Nothing, ChiaveTask, ex2.Type, ex2.Message, ex2.Parameters, ex2.Level) <= 0 Then
                                            Throw New Exception("er_InserisciJobMonitorInfo")
                                        End If
                                    Else
                                        If FunzioniPegasoWeb.InserisciJobMonitorInfo(DBSys, Nothing, ChiaveTask, TelnoVan.TelnoVan.jobResultType.KOresult, "er_genericerror", New List(Of TelnoVan.Exceptions.JobInfoParam), TelnoVan.TelnoVan.jobResultLevel.Error) <= 0 Then
                                            Throw New Exception("er_InserisciJobMonitorInfo")
                                        End If
                                    End If
                                Catch exIn As Exception
                                    Utility.LogRecord(exIn, "InserisciJobMonitorInfo")
                                End Try
                            End If

                            Utility.LogRecord(ex, "PegasoWeb_TransfFor")
                            ' After Commit or Rollback, an ADO.NET transaction's Connection is
                            ' Nothing, so the rollback is skipped when the failure came after the
                            ' commit; the loop then goes on with the next key.
                            If Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then
                                Trans.Rollback()
                            End If
                        End Try
                    End If
                Next
            End If

            ' Closed here on the normal path; the Finally closes it only if an exception left it
            ' open.
            DBDataReadOdbc.Close()

            ok = True
        Catch ex As Exception
            Utility.LogRecord(ex, "PegasoWeb_TransfFor")
            ok = False
        Finally
            If DBDataReadOdbc.State <> ConnectionState.Closed Then
                DBDataReadOdbc.Close()
            End If
        End Try
        Return ok
    End Function

#End Region

End Class
