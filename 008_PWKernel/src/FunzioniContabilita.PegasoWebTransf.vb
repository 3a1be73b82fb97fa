' Posts a comma-separated list of sales invoices into the accounting tables, one invoice per
' transaction on a dedicated write connection. Lookup tables are read once through DBDataRead
' before the loop and shared by every invoice. For each invoice the code refreshes the header,
' resolves the customer records, the tax classification, the accounting causal and the protocol
' number, and prepares the payment schedules. It then writes the registration through
' PegasoWeb_Transf_Dati or PegasoWeb_Transf_DatiAutoFatt, flags the invoice as sent, links the
' schedules and commits. When ChiaveTask is positive, each outcome goes to the job monitor. A
' failing invoice is rolled back without stopping the loop.
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniContabilita

#Region "Pegaso Web"

    ''' <summary>
    ''' Returns True whenever the outer Try completes, even if some or all invoices were rolled
    ''' back; per-invoice results are reported only through the job monitor and the log.
    ''' ListaKFattBollo uses the same comma-separated key format as ListaChiaviFatt. Errore is set
    ''' here only when a progress update fails, and it is also passed down to the registration
    ''' writers.
    ''' </summary>
    Private Function PegasoWeb_Transf(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ListaChiaviFatt As String, ByRef Errore As String, UtenteNotifica As String, ChiaveTask As Integer, ListaKFattBollo As String) As Boolean
        Dim Sql As String = ""
        ' All writes, including the registration number query, go through this connection and the
        ' per-invoice transaction. It is opened here and closed either at the end of the Try or in
        ' the Finally.
        Dim DBWrite As New Odbc.OdbcConnection
        ' Reassigned at the start of each invoice, so after an invoice ends it still refers to
        ' that invoice's finished transaction until the next BeginTransaction.
        Dim Transazione As Odbc.OdbcTransaction = Nothing


        Try
            'Apre la connessione
            DBWrite.ConnectionString = Login.DBAziendaString
            ' If opening fails, the outer Catch logs the error and the function returns False
            ' before any invoice is touched.
            DBWrite.Open()


            ' These helpers are built from the same Login. FunzioniAnagrafiche, used below without
            ' a local instance, is reached as a member of this class.
            Dim FunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)
            Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)
            Dim FunzioniFattureVendita As New FunzioniFattureVendita(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)
            Dim FunzioniModalitaPagamento As New FunzioniModalitaPagamento(Login)

            ' The lookup tables are loaded once through DBDataRead and reused unchanged for every
            ' invoice in the list, outside any write transaction.
            Dim HashAssoggettamenti As SortedList = FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBDataRead)
            Dim HashCausaliVendita As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = FunzioniAnagrafiche.RecuperaHashCausaliVendita(DBDataRead, "")
            Dim HashNazioni As SortedList = FunzioniAnagrafiche.RecuperaHashNazioni(DBDataRead)
            Dim HashRegistriIVA As Generic.Dictionary(Of String, FunzioniAnagrafiche.RegistroIVA) = FunzioniAnagrafiche.RecuperaHashRegIva(DBDataRead, "")
            Dim ListaCausFattEle As ArrayList = FunzioniAnagrafiche.RecuperaListaCausaliFattEle(DBDataRead)
            Dim HashCausaliContabili As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleContabile) = FunzioniAnagrafiche.RecuperaHashCausaliContabili(DBDataRead)
            ' A single cache serves both billing customers and original holders, keyed by trimmed
            ' element code. A code loaded in one role is therefore reused in the other. The cache
            ' lasts across invoices, and a rollback does not clear it.
            Dim HashAnagraficaElementiCliPrinc As New Hashtable 'creo un hash per non rideterminare la stessa anagrafica dei clienti principali per le fatture successive di uno stesso cliente


            'Inizializza variaibili
            Dim objCliPrinc As FunzioniElementi.AnagraficaElementi = Nothing
            ' Declared outside the loop, these objects are reassigned for every invoice before
            ' they are read, so no value carries over from the previous invoice.
            Dim objIntestat_Conto As FunzioniElementi.AnagraficaElementi = Nothing
            Dim objCausaleV As FunzioniAnagrafiche.CausaleVendita = Nothing
            Dim objTestataFatture As FunzioniFattureVendita.TestataFatturaVendita = Nothing
            Dim objCausaleC As FunzioniAnagrafiche.CausaleContabile = Nothing
            Dim objNazione As FunzioniAnagrafiche.Nazione = Nothing
            Dim objModalitaPagamento As FunzioniModalitaPagamento.ModalitaPagamento = Nothing


            ' CausaleContabileFiscale, LocaEstFisc and FattEleFisc are overwritten on every path
            ' of each iteration. NumProtoFatt and listaRegDetta are explicitly reset when each
            ' transaction starts.
            Dim CausaleContabileFiscale As String = ""
            Dim LocaEstFisc As PWKernel.FunzioniAnagrafiche.LocaEst = PWKernel.FunzioniAnagrafiche.LocaEst.Nessuno
            Dim FattEleFisc As FunzioniAnagraficheCoge.StatoPresenzaFattEle = FunzioniAnagraficheCoge.StatoPresenzaFattEle.NonImpostato
            Dim NumProtoFatt As String = ""
            Dim listaRegDetta As ArrayList = Nothing

            ' Counts committed invoices only, and feeds the progress string "processed-total" sent
            ' to the job monitor; for example, "3-10" after three commits out of ten keys.
            Dim numRecProccessed As Integer = 0

            Dim PreparedStatement As Odbc.OdbcCommand = Nothing
            Dim ValoreCampoAppoggio As Object = Nothing

            ' A blank or Nothing list skips all work, and the function still returns True.
            If ((ListaChiaviFatt & "").Trim() <> "") Then

                If ChiaveTask > 0 Then
                    ' The total counts every comma-separated item, blank and "null" entries
                    ' included. For example, "12,,15" reports a total of 3 even though only two
                    ' invoices are attempted.
                    If Not FunzioniPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, PWKernel.FunzioniPegasoWeb.jobsState.inCorso, numRecProccessed & "-" & (ListaChiaviFatt & "").Trim().Split(",").Count(), "") Then
                        Errore = "er_aggJobMonitorState"
                        Throw New Exception("er_aggJobMonitorState")
                    End If
                End If


                ' messaggioEsito is rebuilt for each key, so error and success parameters never
                ' mix between invoices.
                For Each chiaveFatt As String In (ListaChiaviFatt & "").Trim().Split(",")
                    Dim messaggioEsito As New List(Of TelnoVan.Exceptions.JobInfoParam)
                    ' Blank items and the literal text "null" are skipped silently; they are
                    ' neither counted nor reported.
                    If (chiaveFatt & "").Trim() <> "" AndAlso (chiaveFatt & "").Trim() <> "null" Then

                        ' Any exception raised from here to the commit is confined to this
                        ' invoice: the Catch below reports it and rolls back, and the loop
                        ' continues.
                        Try


                            ' Every later read and write for this invoice takes Transazione, so
                            ' the stamp, header update, schedules, registration, counters and
                            ' flags are committed or rolled back together.
                            Transazione = DBWrite.BeginTransaction()
                            NumProtoFatt = ""
                            listaRegDetta = Nothing
                            Dim KInsRegCont As Integer = 1
                            ' The next registration number is MAX(NUMREG)+1, read inside the
                            ' transaction. For example, a maximum of 41 gives 42. An empty table
                            ' returns DBNull, so the default of 1 is kept.
                            Sql = "SELECT MAX(NUMREG) FROM dt_coge_lg"
                            PreparedStatement = New Odbc.OdbcCommand(Sql, DBWrite, Transazione)
                            ValoreCampoAppoggio = PreparedStatement.ExecuteScalar()
                            If ValoreCampoAppoggio IsNot DBNull.Value Then
                                KInsRegCont = Integer.Parse(ValoreCampoAppoggio) + 1
                            End If

                            ' Both sides are wrapped in commas, so key 12 matches ",5,12," but not
                            ' ",5,112,". The key is parsed as an integer first, so " 012" is
                            ' looked up as "12". A non-numeric key raises an exception here, which
                            ' ends up as a generic error.
                            If ("," & ListaKFattBollo & ",").Contains("," & Integer.Parse((chiaveFatt & "").Trim()) & ",") Then
                                'controllo bollo (se va inserito od eliminato)
                                If Not FunzioniFattureVendita.ApplicaBolloVirtuale(DBWrite, Transazione, chiaveFatt, True) Then
                                    messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("CHIAVEFATTURA", chiaveFatt))
                                    Throw New TelnoVan.Exceptions.JobException("er_ApplicaBollo", messaggioEsito)
                                End If
                            End If

                            'Prelevo la testata della fattura da elaborare
                            objTestataFatture = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBWrite, Transazione, Integer.Parse((chiaveFatt & "").Trim()))
                            ' A key of zero or less means no header was found for this invoice
                            ' number.
                            If objTestataFatture.Chiave <= 0 Then
                                messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("CHIAVEFATTURA", chiaveFatt))
                                Throw New TelnoVan.Exceptions.JobException("er_RecuperaTestataFatturaVendita_", messaggioEsito)
                            End If
                            ' These three parameters stay in messaggioEsito, so they accompany
                            ' every later JobException and the success entry for this invoice.
                            messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("NUMEROFATTURA", objTestataFatture.NumeroFattura))
                            messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("DATAFATTURA", objTestataFatture.DataFattura.ToDateString()))
                            messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("CHIAVEFATTURA", objTestataFatture.Chiave & ""))

                            ' True only when EseguitoSuddCoan is 0; it is passed as the last
                            ' argument of the header update.
                            Dim spostaPagDinamAvuoto As Boolean = objTestataFatture.EseguitoSuddCoan = 0
                            'Aggiorno aazLbfatture_ven  in base ai dati che sono stati caricati in aazLbscadenz esattamente come in  PWKernel.DM_ApplicaModificaCliente
                            If Not FunzioniFattureVendita.AggiornaTestataFatturaVendita(DBWrite, Transazione, DBDataRead, Integer.Parse((chiaveFatt & "").Trim()), False, "transfercontabilita", True, False, False, spostaPagDinamAvuoto) Then
                                Throw New TelnoVan.Exceptions.JobException("er_AggiornaTestataFatturaVendita", messaggioEsito)
                            End If

                            ' The header is read again after the update so that every later step
                            ' works with the updated values.
                            objTestataFatture = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBWrite, Transazione, Integer.Parse((chiaveFatt & "").Trim()))
                            If objTestataFatture.Chiave <= 0 Then
                                Throw New TelnoVan.Exceptions.JobException("er_RecuperaTestataFatturaVendita", messaggioEsito)
                            End If

                            'prelevo il tipo di modalita di pagamento in base al codice della modalita di pagamento che troverò nella fatture di vendita
                            objModalitaPagamento = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBDataRead, (objTestataFatture.ModalitaPagamento & "").Trim(), False)
                            ' An empty code means the payment mode named on the header was not
                            ' found.
                            If (objModalitaPagamento.Codice & "").Trim() = "" Then
                                messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("MODPAG", objTestataFatture.ModalitaPagamento))
                                Throw New TelnoVan.Exceptions.JobException("er_RecuperaModalitaPagamento", messaggioEsito)
                            End If

                            ' A blank billing customer ends this invoice with a warning-level
                            ' JobException, and the transaction is rolled back.
                            If (objTestataFatture.ClienteFatturazione & "").Trim() <> "" Then
                                'recupero il cliente a  cui dovrà essere intestata la fattura
                                If HashAnagraficaElementiCliPrinc.ContainsKey((objTestataFatture.ClienteFatturazione & "").Trim()) Then
                                    objCliPrinc = HashAnagraficaElementiCliPrinc.Item((objTestataFatture.ClienteFatturazione & "").Trim())
                                Else
                                    ' Only found records are cached, so a failed lookup is retried
                                    ' for later invoices of the same customer.
                                    objCliPrinc = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, (objTestataFatture.ClienteFatturazione & "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                                    If (objCliPrinc.Codice & "").Trim() = "" Then
                                        messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("CODELEMENTO", objTestataFatture.ClienteFatturazione))
                                        Throw New TelnoVan.Exceptions.JobException("er_PrelevaAnagraficaElementi", messaggioEsito)
                                    End If
                                    HashAnagraficaElementiCliPrinc.Add((objTestataFatture.ClienteFatturazione & "").Trim(), objCliPrinc)
                                End If
                            Else
                                Throw New TelnoVan.Exceptions.JobException("er_vuoto_objFattura.ClienteFatturazione", messaggioEsito, TelnoVan.TelnoVan.jobResultLevel.Warning)
                            End If
                            ' The original holder is checked against the same cache. Its record,
                            ' not the billing customer's, drives the nation classification, the
                            ' fiscal causal lookup and the electronic invoice exemption below.
                            If HashAnagraficaElementiCliPrinc.ContainsKey((objTestataFatture.IntestatarioOriginale & "").Trim()) Then
                                objIntestat_Conto = HashAnagraficaElementiCliPrinc.Item((objTestataFatture.IntestatarioOriginale & "").Trim())
                            Else
                                objIntestat_Conto = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, (objTestataFatture.IntestatarioOriginale & "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)

                                If (objIntestat_Conto.Codice & "").Trim() = "" Then
                                    messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("CODINTES", objTestataFatture.IntestatarioOriginale))
                                    Throw New TelnoVan.Exceptions.JobException("er_PrelevaAnagraficaElementi", messaggioEsito)
                                End If
                                HashAnagraficaElementiCliPrinc.Add((objTestataFatture.IntestatarioOriginale & "").Trim(), objIntestat_Conto)
                            End If

                            ' A holder in the company's own nation is Locale. Any other nation is
                            ' looked up by its string form and classified as Cee when its UE flag
                            ' is set, otherwise ExtraCee.
                            If objIntestat_Conto.Nazione = Login.NazioneAzienda Then
                                LocaEstFisc = PWKernel.FunzioniAnagrafiche.LocaEst.Locale 'Anagrafica Italiana
                            Else
                                objNazione = HashNazioni.Item(objIntestat_Conto.Nazione.ToString()) 'Anagrafica Estera

                                If objNazione.Codice <= 0 Then
                                    messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("NAZIONE", objIntestat_Conto.Nazione))
                                    Throw New TelnoVan.Exceptions.JobException("er_RecuperaNazione", messaggioEsito)
                                End If
                                If objNazione.UE Then LocaEstFisc = PWKernel.FunzioniAnagrafiche.LocaEst.Cee Else LocaEstFisc = PWKernel.FunzioniAnagrafiche.LocaEst.ExtraCee   'Anagrafica UE  'Anagrafica Extra-UE
                            End If
                            'recupero oggetto causale della testata fattura
                            If Not HashCausaliVendita.ContainsKey(objTestataFatture.Causale) Then
                                messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSALE", objTestataFatture.Causale))
                                Throw New TelnoVan.Exceptions.JobException("er_hashCausali", messaggioEsito)
                            End If
                            ' ContainsKey is checked first because the Dictionary indexer throws
                            ' on a missing key; the lookup is also rejected when it returns an
                            ' entry with an empty code.
                            objCausaleV = HashCausaliVendita.Item(objTestataFatture.Causale)
                            If (objCausaleV.Codice & "").Trim() = "" Then
                                messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSALE", objTestataFatture.Causale))
                                Throw New TelnoVan.Exceptions.JobException("er_objCausaleV", messaggioEsito)
                            End If

                            'determino il valore di FattuEleFisc 
                            If ListaCausFattEle.Contains((objCausaleV.Codice & "").Trim()) Then
                                ' FattEleFisc is Si only when three things hold: the sales causal
                                ' is in the electronic-invoice list, the invoice state is neither
                                ' Nessuna nor Esclusa, and the holder's PaPr is not Esonerato.
                                ' Every other combination gives No.
                                If objTestataFatture.StatoFattElettronica = FunzioniFattureVendita.StatoFatturazioneElettronica.Nessuna OrElse objTestataFatture.StatoFattElettronica = FunzioniFattureVendita.StatoFatturazioneElettronica.Esclusa Then
                                    'doc senza fattura elettronica
                                    FattEleFisc = FunzioniAnagraficheCoge.StatoPresenzaFattEle.No
                                Else
                                    If Not (objIntestat_Conto.AttributiFinanziari.PaPr = FunzioniElementi.PaPr.Esonerato) Then
                                        'doc con fattura elettronica
                                        FattEleFisc = FunzioniAnagraficheCoge.StatoPresenzaFattEle.Si
                                    Else
                                        FattEleFisc = FunzioniAnagraficheCoge.StatoPresenzaFattEle.No
                                    End If

                                End If

                            Else
                                FattEleFisc = FunzioniAnagraficheCoge.StatoPresenzaFattEle.No
                            End If
                            'Determino la Causale Contabile da recuperare per l'importazione dei dati della fattura
                            If (objCausaleV.CausaleFiscale & "").Trim() <> "" Then
                                ' A fiscal causal set on the sales causal takes precedence.
                                ' Otherwise it is resolved from configuration using the sales
                                ' causal type, holder code, LocaEstFisc and FattEleFisc.
                                CausaleContabileFiscale = (objCausaleV.CausaleFiscale & "").Trim()
                            Else
                                CausaleContabileFiscale = Me.FunzioniAnagrafiche.RecuperaCodiceCausaleContDaConf(DBDataRead, FunzioniAnagrafiche.TipoCausale.Vendita, (objCausaleV.TipoCausale & "").Trim(), (objIntestat_Conto.Codice & "").Trim(), LocaEstFisc, FattEleFisc, False)
                            End If 'Causale Contabile Originale
                            ' No accounting causal could be determined, which is reported as a
                            ' warning, not an error.
                            If (CausaleContabileFiscale & "").Trim() = "" Then
                                messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSALE", objCausaleV.Codice))
                                Throw New TelnoVan.Exceptions.JobException("er_causalecontabileCausVen", messaggioEsito, TelnoVan.TelnoVan.jobResultLevel.Warning)
                            End If
                            If Not HashCausaliContabili.ContainsKey((CausaleContabileFiscale & "").Trim()) Then
                                messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSCONT", CausaleContabileFiscale))
                                Throw New TelnoVan.Exceptions.JobException("er_hashCausaliCont", messaggioEsito)
                            End If
                            ' As with the sales causals, the key must exist in the dictionary and
                            ' map to an entry with a non-empty code.
                            objCausaleC = HashCausaliContabili.Item((CausaleContabileFiscale & "").Trim())

                            If (objCausaleC.Codice & "").Trim() = "" Then
                                messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("CAUSCONT", CausaleContabileFiscale))
                                Throw New TelnoVan.Exceptions.JobException("er_RecuperaCausaleContabile", messaggioEsito)
                            End If

                            ' If the protocol counter is automatic and shares its counter code
                            ' with an automatic document counter, the invoice number is reused. If
                            ' it is automatic with a separate counter, the number is computed
                            ' inside the transaction. A manual protocol counter also reuses the
                            ' invoice number.
                            If objCausaleC.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                                If objCausaleC.TipoContNumDoc = FunzioniAnagrafiche.TipoContatore.Automatico AndAlso objCausaleC.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico AndAlso objCausaleC.CodContatoreNumDoc = objCausaleC.CodContatoreNumProto Then
                                    NumProtoFatt = objTestataFatture.NumeroFattura
                                Else
                                    NumProtoFatt = Me.CalcolaNumProtocollo(DBWrite, Transazione, objCausaleC, objTestataFatture.DataFattura, "", 0, "", True, False, listaRegDetta, "")
                                End If
                            Else
                                NumProtoFatt = objTestataFatture.NumeroFattura
                            End If

                            ' These two checks enforce the causal's mandatory protocol and
                            ' document number rules and end the invoice as warnings.
                            If objCausaleC.ObbProtocollo = True Then
                                If (NumProtoFatt & "").Trim() = "" Then
                                    Throw New TelnoVan.Exceptions.JobException("er_impostaprotocollofat", messaggioEsito, TelnoVan.TelnoVan.jobResultLevel.Warning)
                                End If
                            End If


                            If objCausaleC.ObbNumDoc = True Then
                                If (objTestataFatture.NumeroFattura & "").Trim() = "" Then
                                    Throw New TelnoVan.Exceptions.JobException("er_numdocobb", messaggioEsito, TelnoVan.TelnoVan.jobResultLevel.Warning)
                                End If
                            End If

                            'sposto la gestione degli scadenzari fuori controllando che le scadenze non siano state già pagate prima di inizializzare gli agenti
                            Dim listaScadFatture As ArrayList = Nothing
                            Dim objScadFatt As FunzioniScadenziari.Scadenza
                            Dim inizAgenti As Boolean = True

                            ' Schedules are read before any insert. inizAgenti stays True only if
                            ' every schedule has AvanzamentoPagamento "N" and LivelloSoll 0, which
                            ' includes the case of no schedules. Any paid or reminded schedule
                            ' sets it to False.
                            listaScadFatture = FunzioniScadenziari.PrelevaScadenzeFattura(DBWrite, Transazione, (objTestataFatture.Chiave & ""), FunzioniScadenziari.TipoScadenziario.Cliente)
                            For Each objScadFatt In listaScadFatture
                                If objScadFatt.AvanzamentoPagamento <> "N" OrElse objScadFatt.LivelloSoll > 0 Then
                                    inizAgenti = False
                                    Exit For
                                End If
                            Next

                            ' Only for causals that use schedules, and only when no existing
                            ' schedule has progressed, is the schedule inserted and the payment
                            ' status set to EmessaScadenza. Otherwise the existing schedules are
                            ' kept as they are.
                            If objCausaleC.UtilizzaScadenze Then
                                If inizAgenti Then
                                    If Not FunzioniScadenziari.InserisciScadenziario(DBDataRead, DBWrite, Transazione, objTestataFatture.Chiave, FunzioniScadenziari.TipoScadenziario.Cliente) Then
                                        Throw New TelnoVan.Exceptions.JobException("er_InserisciScadenziarioFatturaVendita", messaggioEsito)
                                    End If

                                    ' aggiorno stato pagamento della fattura a RATEIZZATA - qui son sempre sicuro che sono rimaste aperte le scadenze 
                                    If Not FunzioniFattureVendita.SettaAvanzamentoPagamentoTestataFatturaVendita(DBWrite, Transazione, objTestataFatture.Chiave, FunzioniFattureVendita.StatoPagamentoFattura.EmessaScadenza) Then
                                        Throw New TelnoVan.Exceptions.JobException("er_SettaAvanzamentoPagamentoTestataFatturaVendita", messaggioEsito)
                                    End If
                                End If
                            End If

                            ' KRegCoge is the key of the new accounting registration. A value of
                            ' zero or less is treated as failure. Self-invoice causals
                            ' (AutoFattExEU) go through the dedicated writer, and its failure
                            ' raises a plain Exception, which the Catch records as a generic error
                            ' without the invoice parameters.
                            Dim KRegCoge As Integer = 0
                            If Not objCausaleC.AutoFattExEU Then
                                KRegCoge = PegasoWeb_Transf_Dati(DBWrite, Transazione, DBDataRead, objTestataFatture, HashAssoggettamenti, HashNazioni, HashRegistriIVA, objCliPrinc, objIntestat_Conto, KInsRegCont, objCausaleV, objCausaleC, NumProtoFatt, Errore, ChiaveTask, messaggioEsito)
                                If KRegCoge <= 0 Then
                                    Throw New TelnoVan.Exceptions.JobException("er_PegasoWeb_Transf_Dati", messaggioEsito)
                                End If
                            Else
                                KRegCoge = PegasoWeb_Transf_DatiAutoFatt(DBWrite, Transazione, DBDataRead, objTestataFatture, HashAssoggettamenti, HashNazioni, HashRegistriIVA, objCliPrinc, objIntestat_Conto, KInsRegCont, objCausaleV, objCausaleC, NumProtoFatt, Errore, ChiaveTask, messaggioEsito)
                                If KRegCoge <= 0 Then
                                    Throw New Exception("er_PegasoWeb_Transf_DatiAutoFatt_" & objTestataFatture.Chiave)
                                End If

                            End If

                            ' This mirrors the choice made for NumProtoFatt. Only a separate
                            ' automatic protocol counter is advanced here, to the number computed
                            ' earlier. Manual counters are left untouched.
                            If objCausaleC.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico Then
                                If objCausaleC.TipoContNumDoc = FunzioniAnagrafiche.TipoContatore.Automatico AndAlso objCausaleC.TipoContNumProto = FunzioniAnagrafiche.TipoContatore.Automatico AndAlso objCausaleC.CodContatoreNumDoc = objCausaleC.CodContatoreNumProto Then
                                    'non faccio nulla e lascio il contatore per la stessa chiave di protocollo e di doc invariato che sarà aggiornato nella Chiusura della funzione AggiornaRegCoGe
                                Else
                                    If Not Me.SettaContatoreProtocollo(DBWrite, Transazione, objCausaleC.CodContatoreNumProto, NumProtoFatt, objTestataFatture.DataFattura) Then
                                        messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("NUMPROTO", objCausaleC.CodContatoreNumProto))
                                        Throw New TelnoVan.Exceptions.JobException("er_SettaContatoreProtocollo", messaggioEsito)
                                    End If
                                End If
                            End If


                            'alla fine di tutto setto il flag SentContabilita a true per indicare che la fattura è stata inserita e non dovrò più inserirla
                            If Not FunzioniFattureVendita.SettaFlagSentContabilita(DBWrite, Transazione, objTestataFatture.Chiave, True) Then
                                'setto il flag delle sentContabilita della tabelle aazLbfattureVen
                                'imposto il flag SentContabilita a true per indicare che la fattura è stata inserita e non dovrò più inserirla
                                Throw New TelnoVan.Exceptions.JobException("er_SettaFlagSentContabilita", messaggioEsito)
                            End If


                            ' Schedules are re-read only when they were just inserted. Otherwise
                            ' the list read before the insert is linked to KRegCoge. Causals that
                            ' do not use schedules link nothing.
                            If objCausaleC.UtilizzaScadenze Then
                                If inizAgenti Then
                                    listaScadFatture = FunzioniScadenziari.PrelevaScadenzeFattura(DBWrite, Transazione, (objTestataFatture.Chiave & ""), FunzioniScadenziari.TipoScadenziario.Cliente)
                                End If
                                If listaScadFatture.Count > 0 Then
                                    Dim scad As FunzioniScadenziari.Scadenza
                                    For Each scad In listaScadFatture
                                        If Not FunzioniScadenziari.LegaScadenzaAKRegContabile(DBWrite, Transazione, scad.Chiave, KRegCoge) Then
                                            messaggioEsito.Add(New TelnoVan.Exceptions.JobInfoParam("SCAD", scad.Chiave))
                                            Throw New TelnoVan.Exceptions.JobException("er_LegaScadenzaAKRegContabile", messaggioEsito)
                                        End If
                                    Next
                                End If
                            End If

                            ' The commit happens only after every step succeeds, and the processed
                            ' counter counts committed invoices only.
                            Transazione.Commit()
                            numRecProccessed += 1

                            ' A failure in either monitor call after the commit is caught by the
                            ' Catch below. The invoice stays committed, and the Connection check
                            ' there skips the rollback.
                            If ChiaveTask > 0 Then
                                If Not FunzioniPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, PWKernel.FunzioniPegasoWeb.jobsState.inCorso, numRecProccessed & "-" & (ListaChiaviFatt & "").Trim().Split(",").Count(), "") Then
                                    Errore = "er_aggJobMonitorState"
                                    Throw New Exception("er_aggJobMonitorState")
                                End If
                                ' The success entry carries the invoice number, date and key
                                ' collected in messaggioEsito.
                                If (FunzioniPegasoWeb.InserisciJobMonitorInfo(DBSys, Nothing, ChiaveTask, TelnoVan.TelnoVan.jobResultType.ok, "ok_transf", messaggioEsito, TelnoVan.TelnoVan.jobResultLevel.Warning) <= 0) Then
                                    Throw New Exception("er_InserisciJobMonitorInfo")
                                End If
                            End If

                        Catch ex As Exception
                            'Loggo su linguaccia

                            If ChiaveTask > 0 Then
                                ' Monitor logging has its own Try, so a failure while recording
                                ' the error is only logged and does not hide the original
                                ' exception or stop the rollback.
                                Try
                                    ' A JobException supplies its own type, message, parameters
                                    ' and level. Any other exception is recorded as
                                    ' er_genericerror at info level with no parameters.
                                    If TypeOf ex Is TelnoVan.Exceptions.JobException Then
                                        Dim jobException As TelnoVan.Exceptions.JobException = ex
                                        If (FunzioniPegasoWeb.InserisciJobMonitorInfo(DBSys, Nothing, ChiaveTask, jobException.Type, jobException.Message, jobException.Parameters, jobException.Level) <= 0) Then
                                            Throw New Exception("er_InserisciJobMonitorInfo")
                                        End If
                                    Else
                                        If (FunzioniPegasoWeb.InserisciJobMonitorInfo(DBSys, Nothing, ChiaveTask, TelnoVan.TelnoVan.jobResultType.error, "er_genericerror", New List(Of TelnoVan.Exceptions.JobInfoParam), TelnoVan.TelnoVan.jobResultLevel.info) <= 0) Then
                                            Throw New Exception("er_InserisciJobMonitorInfo")
                                        End If

                                    End If
                                Catch exInsertMonitorInfo As Exception
                                    Utility.LogRecord(exInsertMonitorInfo, "InserisciJobMonitorInfo")
                                End Try
                            End If
                            ' Every per-invoice failure is written to the log, whether or not a
                            ' job monitor task is active.
                            Utility.LogRecord(ex, "PegasoWeb_Transf")
                            ' A committed or already ended transaction has no Connection, so this
                            ' check avoids rolling it back. It also covers a Transazione left over
                            ' from the previous invoice when BeginTransaction itself fails.
                            If Not Transazione Is Nothing AndAlso Not (Transazione.Connection Is Nothing) Then Transazione.Rollback()
                        End Try
                    End If
                Next
            End If

            'Chiude la connessione
            DBWrite.Close()

            'Imposta il valore di ritorno a true dato che non ci sono stati errori
            Return True
        Catch ex As Exception
            'Loggo su linguaccia
            Utility.LogRecord(ex, "PegasoWeb_Transf")

            'Imposta il valore di ritorno a false dato che c'è stato un errore
            Return False

        Finally
            ' The connection is closed here only when an exception skipped the normal Close, for
            ' example a failed progress update before the loop.
            If DBWrite.State <> ConnectionState.Closed Then DBWrite.Close()
        End Try
    End Function


#End Region


End Class
