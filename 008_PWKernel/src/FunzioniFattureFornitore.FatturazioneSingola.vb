' Builds one supplier invoice (or pre-invoice when PreFattura is set) for a single combination of
' supplier, invoice causal, payment mode and CIG/CUP, writing through DBData inside DBDataTran
' while reading master data mostly through dbDataRead. FatturazioneSingola first resolves the
' payment mode, supplier record, banks, currency and the causals to scan. It then probes the first
' open DDT or order header, obtains a protocol number that ControllaProtocolloFatturaUnivoco
' accepts, and creates the invoice header. For each causal it inserts rows from the supplier's not
' fully processed DDTs, then from order rows not yet invoiced, copying notes onto each new row.
' Afterwards it updates the header, applies VAT exemptions and appends a summary line to
' FattureCreate; every failure is turned into an exception, logged, and reported as -1.
Imports System.Web
Imports TelnoVan.TelnoVan
Imports ConvalidateSerialKey

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Returns the key of the new invoice header, or -1 on any error. Combinazione must carry at
    ''' least three "_" parts and one ";" part. NumeroProtocollo set to Nothing asks the method to
    ''' generate the number. An empty string is used as given. The method does not roll back
    ''' DBDataTran itself when it fails.
    ''' </summary>
    Public Function FatturazioneSingola(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBSys As Odbc.OdbcConnection, ByRef dbDataRead As Odbc.OdbcConnection, ByVal Language As Dictionary(Of String, String), ByVal Combinazione As String, ByVal NumeroFattura As String, ByVal NumeroProtocollo As String, ByVal DataFattura As Integer, ByVal DataRegistrazione As Integer, ByRef FattureCreate As ArrayList, ByRef FattureSaltate As ArrayList, ByVal FiltroDataDocDa As Integer, ByVal FiltroDataDocA As Integer, ByVal FiltroCausale As String, ByVal FiltroMagazzino As String, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal PreFattura As Boolean, ByVal BancaAppPag As String, ByVal BancaForn As String, ByVal ModPagFatt As String, ByVal bancaAppForz As Boolean, Optional ByVal BolloVirtuale As Boolean = False) As Integer
        Try

            ' Holds the key returned by CreaTestataFatturaFornitore, and this is also the success
            ' return value.
            Dim Idx As Integer = 0
            ' Each helper is built with the class's Login and is used only inside this call.
            Dim objFunzioniDDTFornitore As New FunzioniDDTFornitore(Login)
            Dim objFunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim objFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim objFunzioniElementi As New FunzioniElementi(Login)
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objFunzioniListini As New FunzioniListini(Login)
            Dim objFunzioniModPag As New FunzioniModalitaPagamento(Login)

            Dim Fornitore As String = ""
            Dim CausaleFat As String = ""
            Dim ModPag As String = ""
            Dim CigCup As String = ""
            Dim ModPagFornRag As String = ""

            ' Combinazione is read as "Fornitore_Causale_ModPag;CIG_CUP". For example,
            ' "F001_ACQ_RB30;CIG1_CUP1" gives F001, ACQ, RB30 (the third "_" part "RB30;CIG1" cut
            ' at ";") and CigCup "CIG1_CUP1". Supplier, causal and payment codes must therefore
            ' contain neither separator.
            Fornitore = Combinazione.Trim.Split("_")(0)
            CausaleFat = Combinazione.Trim.Split("_")(1)
            ModPag = Combinazione.Trim.Split("_")(2).Split(";")(0)
            CigCup = Combinazione.Trim.Split(";")(1)
            ' A non-blank ModPagFatt from the caller overrides the payment mode taken from the
            ' combination. ModPag itself still filters the DDTs and order rows below.
            If (ModPagFatt & "").Trim <> "" Then
                ModPagFornRag = (ModPagFatt & "").Trim
            Else
                ModPagFornRag = ModPag
            End If

            'Leggo il parametro NUMPROTOCOLLO
            Dim ParameterINIClienti As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureFornitore", "", True)
            ' Stays 0 when the chosen date fails Utility.IsDate. In that case the later
            ' Substring(0, 4) on "0" throws, and the method returns -1.
            Dim DataNumProtocolloFat As Integer = 0
            ' NUMPROTOCOLLO set to empty or "datafattura" numbers by invoice date, and
            ' "dataregistrazione" numbers by registration date. Any other value, or a missing key,
            ' falls back to the invoice date.
            If ParameterINIClienti.ContainsKey("NUMPROTOCOLLO") AndAlso (ParameterINIClienti("NUMPROTOCOLLO") = "" OrElse ParameterINIClienti("NUMPROTOCOLLO") = "datafattura") Then
                If Utility.IsDate(CStr(DataFattura)) Then DataNumProtocolloFat = DataFattura
            ElseIf ParameterINIClienti.ContainsKey("NUMPROTOCOLLO") AndAlso ParameterINIClienti("NUMPROTOCOLLO") = "dataregistrazione" Then
                If Utility.IsDate(CStr(DataRegistrazione)) Then DataNumProtocolloFat = DataRegistrazione
            Else
                If Utility.IsDate(CStr(DataFattura)) Then DataNumProtocolloFat = DataFattura
            End If

            ' An empty Codice means the payment mode was not found, and the whole invoice is
            ' abandoned.
            Dim ModPagRec As FunzioniModalitaPagamento.ModalitaPagamento = objFunzioniModPag.RecuperaModalitaPagamento(dbDataRead, (ModPagFornRag & "").Trim, False)
            If (ModPagRec.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaModalitaPagamento_" & (ModPagFornRag & "").Trim)

            ' The supplier record comes without addresses. Its Codice, Tipo, Nazione, Valuta and
            ' financial attributes feed everything below.
            Dim AnagFornitore As FunzioniElementi.AnagraficaElementi = objFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, True, True, True, False, False)
            If (AnagFornitore.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Fornitore)

            ' A bank passed in by the caller always wins. Only an empty BancaForn is filled from
            ' the supplier's own bank.
            If (AnagFornitore.AttributiFinanziari.Banca & "").Trim <> "" AndAlso BancaForn = "" Then
                BancaForn = AnagFornitore.AttributiFinanziari.Banca
            End If
            ' Precedence for the support bank is the caller's value, then the payment mode's bank,
            ' then the supplier's, then the first order header found below, and finally the
            ' company default.
            If (ModPagRec.BancaAppoggio & "").Trim <> "" AndAlso BancaAppPag = "" Then
                BancaAppPag = ModPagRec.BancaAppoggio
            End If
            If (AnagFornitore.AttributiFinanziari.BancaAppPag & "").Trim <> "" AndAlso BancaAppPag = "" Then
                BancaAppPag = AnagFornitore.AttributiFinanziari.BancaAppPag
            End If

            ' Currency falls back from the caller to the supplier and then to the company
            ' currency. A purchase order header found in the probe below can still replace it.
            If (Valuta & "").Trim = "" Then
                Valuta = AnagFornitore.Valuta
            End If

            If (Valuta & "").Trim = "" Then
                Valuta = Login.ValutaAzienda
            End If

            'Ottengo l'hashtable delle causali su cui effettuare la fatturazione.
            Dim Causali As SortedList = Nothing
            ' Without a causal filter, every purchase causal is scanned. With a filter, the list
            ' holds just that one causal, keyed by its trimmed code.
            If (FiltroCausale & "").Trim = "" Then
                Causali = objFunzioniAnagrafiche.RecuperaHashCausaliAcquisto(dbDataRead)
                If Causali Is Nothing Then Throw New Exception("er_RecuperaHashCausaliAcquisto")
            Else
                Dim Causale As FunzioniAnagrafiche.CausaleAcquisto = objFunzioniAnagrafiche.RecuperaCausaleAcquisto(dbDataRead, (FiltroCausale & "").Trim)
                If (Causale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & FiltroCausale)
                Causali = New SortedList
                Causali.Add((Causale.Codice & "").Trim, Causale)
            End If

            'Ottengo l'eleco delle chiavi dei ddt del fornitore non evasi.
            Dim ElencoChiaviDDTFornitore As New ArrayList
            ' These are reused across both causal passes and are reassigned by each lookup rather
            ' than merged, except ElencoChiaviDDTFornitore in the first pass.
            Dim ElencoChiaviOrdiniFornitore As New ArrayList
            Dim ElencoRigheOrdiniFornitore As New ArrayList
            Dim ElencoRigheOrdiniAcquistoTerzistiFornitore As New ArrayList

            'Provo a recuperare una testata di fatturazione nel caso non riesca a recuperare nulla non devo recuperare il prossimo numero.
            Dim TrovatoDocumento As Boolean = False

            ' SortedList enumerates by key, so causals are visited in key order in both passes.
            Dim CausaliEnum As IDictionaryEnumerator = Causali.GetEnumerator()
            While CausaliEnum.MoveNext()
                Dim CausTest As DictionaryEntry = CType(CausaliEnum.Current, DictionaryEntry)
                Dim CausEle As FunzioniAnagrafiche.CausaleAcquisto = CType(CausTest.Value, FunzioniAnagrafiche.CausaleAcquisto)

                'Ottengo l'eleco delle chiavi dei ddt del fornitore non evasi.
                ElencoChiaviOrdiniFornitore = objFunzioniDDTFornitore.RecuperaChiaviDDTNonEvaseCompletamenteVista(dbDataRead, (AnagFornitore.Codice & "").Trim, CausEle.TipoCausale, FiltroDataDocDa, FiltroDataDocA, FiltroMagazzino, CausEle.Codice, 0, 0, "", "", (ModPag & "").Trim, CigCup.Trim.ToString.Split("_")(0), CigCup.Trim.ToString.Split("_")(1), True)
                ' Despite its name, this list holds the DDT keys for the current causal. This
                ' first pass filters by each causal's own TipoCausale, while the insertion pass
                ' below uses the invoice causal's TipoCausale.
                If ElencoChiaviOrdiniFornitore Is Nothing Then Throw New Exception("er_RecuperaChiaviDDTNonEvaseCompletamenteVista_" & (AnagFornitore.Codice & "").Trim)
                ElencoChiaviDDTFornitore.AddRange(ElencoChiaviOrdiniFornitore)

                'Ottengo l'eleco delle chiavi delle righe di orine non fatturati che verranno fatturati per ultimi.
                ElencoRigheOrdiniFornitore = objFunzioniDDTFornitore.RecuperaRigheOrdiniFornitoreNoFatt(dbDataRead, (AnagFornitore.Codice & "").Trim, False, FunzioniCommenti.ModalitaRestituzioneNota.Html _
                                                                                                              , CausEle.Codice, FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto.NonIniziata & "," & FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto.Parziale, "", FiltroMagazzino, 0, FiltroDataDocDa, FiltroDataDocA _
                                                                                                              , "", "", (ModPag & "").Trim, CausEle.TipoCausale, "")
                ' Order rows in state NonIniziata or Parziale are fetched without an exclusion
                ' list here. They are only probed, never inserted, in this pass.
                If ElencoRigheOrdiniFornitore Is Nothing Then Throw New Exception("er_RecuperaRigheOrdiniFornitoreNoFatt_" & (AnagFornitore.Codice & "").Trim)

                ' Once a document has been found for one causal, later causals only repeat the
                ' lookups and take no further values.
                If TrovatoDocumento = False Then

                    ' Only the first DDT key is examined, to confirm that its header exists. A
                    ' missing header aborts the invoice even though nothing has been written yet.
                    For Each Chiave As Integer In ElencoChiaviOrdiniFornitore
                        Dim Testata As FunzioniDDTFornitore.TestataDDTFornitore = objFunzioniDDTFornitore.RecuperaTestataDDTFornitore(dbDataRead, Chiave)
                        If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTFornitore_" & Chiave)
                        TrovatoDocumento = True
                        Exit For
                    Next

                    ' With no DDT for this causal, the first order row with a recognised order
                    ' type decides the currency and, if still empty, the support bank.
                    If TrovatoDocumento = False Then
                        For Each Elemento As FunzioniDDTFornitore.RigaOrdineFornitore In ElencoRigheOrdiniFornitore
                            ' Rows whose TipoOrdine is neither OrdineAcquisto nor OrdineContoTerzi
                            ' are passed over, and the loop moves to the next row.
                            Select Case Elemento.TipoOrdine
                                Case TipoOrdine.OrdineAcquisto
                                    Dim TestataOrdAcq As FunzioniOrdiniAcquisto.TestataOrdineAcquisto = objFunzioniOrdiniAcquisto.RecuperaTestataOrdineAcquisto(dbDataRead, Elemento.ObjRigaOrdAcq.ChiaveOrdine)
                                    If TestataOrdAcq.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & Elemento.ObjRigaOrdAcq.ChiaveOrdine)
                                    ' A purchase order currency replaces Valuta even when the
                                    ' caller supplied one. Work orders (conto lavoro) carry no
                                    ' currency here and leave it unchanged.
                                    If TestataOrdAcq.Valuta <> "" Then Valuta = TestataOrdAcq.Valuta
                                    If BancaAppPag.Trim = "" AndAlso TestataOrdAcq.Banca <> "" Then BancaAppPag = TestataOrdAcq.Banca
                                    TrovatoDocumento = True
                                    Exit For
                                Case TipoOrdine.OrdineContoTerzi
                                    Dim TestataOrdTer As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = objFunzioniOrdiniContoLavoro.RecuperaTestataOrdineContoLavoro(dbDataRead, Elemento.ObjRigaOrdTer.ChiaveOrdine)
                                    If TestataOrdTer.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & Elemento.ObjRigaOrdTer.ChiaveOrdine)
                                    If BancaAppPag.Trim = "" AndAlso TestataOrdTer.Banca <> "" Then BancaAppPag = TestataOrdTer.Banca
                                    TrovatoDocumento = True
                                    Exit For
                            End Select
                        Next
                    End If

                End If
            End While

            ' If CausaleFat is not among the scanned causals, the lookup yields no usable Codice.
            ' The method then ends with -1 either way.
            Dim CausFat As FunzioniAnagrafiche.CausaleAcquisto = CType(Causali.Item(CausaleFat), FunzioniAnagrafiche.CausaleAcquisto)
            If (CausFat.Codice & "").Trim = "" Then Throw New Exception("er_HashCausaliDaFatt_" & CausaleFat)
            Dim oFunzioniPW As New FunzioniPegasoWeb(Login)
            ' Protocol numbering configuration is looked up by this destination, so invoices and
            ' pre-invoices have separate sequences.
            Dim DestTestNumDoc As String = "FATFOR"
            If PreFattura Then
                DestTestNumDoc = "PREFATFOR"
            End If
            ' Only the first value of the returned collection is used, and it must be an ArrayList
            ' with at least one entry.
            Dim dtContFatElettVend As ArrayList = CType(oFunzioniPW.recuperaConfNumDocDaCausale(DBData, DBDataTran, DestTestNumDoc, FunzioniAnagrafiche.TipoCausale.Nessuno, "", "").Values(0), ArrayList)
            If dtContFatElettVend.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_" & DestTestNumDoc)

            ' The loop draws a number, then checks it against existing protocols for the year (the
            ' first four digits of DataNumProtocolloFat, e.g. 20240315 gives 2024). If the check
            ' fails, it stores that number in the counter and draws again. It ends only when a
            ' number passes or a call throws.
            If NumeroProtocollo Is Nothing Then
                Dim Esito As Boolean = False
                While Esito = False

                    'Ottengo il nuovo progressivo fattura.
                    NumeroProtocollo = oFunzioniPW.calcolaNumDoc(DBData, DBDataTran, DestTestNumDoc, FunzioniAnagrafiche.TipoCausale.Nessuno, "", "", CStr(DataNumProtocolloFat), "", 0, "", "", dtContFatElettVend, True, False)
                    If (NumeroProtocollo & "").Trim = "" Then Throw New Exception("er_RecuperaProssimoContatoreProtocolloFatFor_" & Combinazione)

                    ' The uniqueness check runs on the write connection inside the same
                    ' transaction, so protocols created earlier in this transaction are visible to
                    ' it.
                    Esito = CBool(ControllaProtocolloFatturaUnivoco(DBData, DBDataTran, NumeroProtocollo, "", CInt(DataNumProtocolloFat.ToString.Substring(0, 4)), 0, ParameterINIClienti))
                    If Esito = False Then
                        'Aggiorno il contatore cliente.
                        If SettaContatoreProtocolloFattura(DBData, DBDataTran, NumeroProtocollo, CInt(DataNumProtocolloFat.ToString.Substring(0, 4)), dtContFatElettVend) = False Then Throw New Exception("er_SettaContatoreProtocolloFattura_" & NumeroProtocollo)
                    End If
                End While
            End If

            ' Last fallback for the support bank: the company's default bank, read through the
            ' system connection DBSys.
            If (BancaAppPag & "").Trim = "" Then
                BancaAppPag = (oFunzioniPW.RecuperaBancaAziendaPredefinita(DBSys).CodiceBanca & "").Trim
            End If

            Dim CausEstera As String = ""
            ' Pre-invoices get no accounting causal. For real invoices, the invoice causal's
            ' fiscal causal is used when it is set.
            If PreFattura = False Then
                CausEstera = CausFat.CausaleFiscale
                If (CausEstera & "").Trim = "" Then
                    Dim LocalEstera As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
                    Dim Nazi As New FunzioniAnagrafiche.Nazione
                    ' The supplier nation is compared numerically with the company nation. Equal
                    ' means Locale; otherwise the nation record decides Cee (UE flag) or ExtraCee,
                    ' and a missing nation aborts.
                    If AnagFornitore.Nazione = CDbl(Login.NazioneAzienda) Then
                        LocalEstera = FunzioniAnagrafiche.LocaEst.Locale
                    Else
                        Nazi = objFunzioniAnagrafiche.RecuperaNazione(dbDataRead, AnagFornitore.Nazione)
                        If Nazi.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & AnagFornitore.Nazione)
                        If Nazi.UE Then
                            LocalEstera = FunzioniAnagrafiche.LocaEst.Cee
                        Else
                            LocalEstera = FunzioniAnagrafiche.LocaEst.ExtraCee
                        End If
                    End If
                    ' The accounting causal is resolved from configuration by purchase type,
                    ' causal type, supplier and the locality computed above.
                    CausEstera = objFunzioniAnagrafiche.RecuperaCodiceCausaleContDaConf(dbDataRead, FunzioniAnagrafiche.TipoCausale.Acquisto, CausFat.TipoCausale, (AnagFornitore.Codice & "").Trim, LocalEstera, FunzioniAnagraficheCoge.StatoPresenzaFattEle.NonImpostato, False)
                End If
            End If

            'Creo la testata della fattura.
            Idx = CreaTestataFatturaFornitore(DBData, DBDataTran, NumeroFattura, DataFattura, NumeroProtocollo, TipoFatturaFornitore.FatturaFornitore, AnagFornitore.Tipo, AnagFornitore.Codice, Valuta _
                                                , CDbl(Cambio), DataRegistrazione, 0, 0, 0, (ModPagRec.Codice & "").Trim, False, PreFattura, CausFat.Codice, BolloVirtuale _
                                                , CigCup.Trim.ToString.Split("_")(0), CigCup.Trim.ToString.Split("_")(1), BancaAppPag, BancaForn, CausEstera, bancaAppForz _
                                                , ParameterINIClienti, False, "", "", 0)
            ' Idx is the new header key, and any value <= 0 aborts. Next,
            ' SettaContatoreProtocolloFattura is called with NumeroProtocollo for the protocol
            ' year, even when the caller supplied the number.
            If Idx <= 0 Then Throw New Exception("er_CreaTestataFatturaFornitore")


            ''Ogni fattura prende come numero protocollo quello passato e prendo il prossimo.
            If SettaContatoreProtocolloFattura(DBData, DBDataTran, NumeroProtocollo, CInt(DataNumProtocolloFat.ToString.Substring(0, 4)), dtContFatElettVend) = False Then Throw New Exception("er_SettaContatoreProtocolloFattura_" & NumeroProtocollo)

            'Recupero la testata della fattura appena creata.
            Dim TestataFatFor As TestataFatturaFornitore = Me.RecuperaTestataFatturaFornitore(DBData, DBDataTran, Idx)
            ' The header is reread through the transaction because it is not committed yet. Its
            ' Chiave links every row and note inserted below.
            If TestataFatFor.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & Idx)

            '''''''''''''''''''''''''''''''
            'Parte di riscrittura
            '''''''''''''''''''''''''''''''
            Dim TrovaRigaKit As Boolean = False
            ' Per-row working values are shared by both insertion loops and reset at the start of
            ' each row, so one row's account or origin never leaks into the next.
            Dim DescCallInfoProd As String = ""
            Dim ContoRigaF As String = ""
            Dim CentroProfitto As String = ""
            Dim VoceCosto As String = ""
            Dim MadeInRow As String = ""
            Dim OriPref As FunzioniProdotti.OriginePreferenziale = FunzioniProdotti.OriginePreferenziale.NonImpostato
            Dim IdRigaFat As Integer = 0

            ' Second pass over the same causals, this time inserting rows into the header created
            ' above.
            Dim CausaliEnum2 As IDictionaryEnumerator = Causali.GetEnumerator()
            While CausaliEnum2.MoveNext()
                Dim CausTest As DictionaryEntry = CType(CausaliEnum2.Current, DictionaryEntry)
                Dim CausEle As FunzioniAnagrafiche.CausaleAcquisto = CType(CausTest.Value, FunzioniAnagrafiche.CausaleAcquisto)

                'Ottengo l'eleco delle chiavi dei ddt del fornitore non evasi.
                ElencoChiaviDDTFornitore = objFunzioniDDTFornitore.RecuperaChiaviDDTNonEvaseCompletamenteVista(dbDataRead, (AnagFornitore.Codice & "").Trim, CausFat.TipoCausale, FiltroDataDocDa, FiltroDataDocA, FiltroMagazzino, CausEle.Codice, 0, 0, "", "", (ModPag & "").Trim, CigCup.Trim.ToString.Split("_")(0), CigCup.Trim.ToString.Split("_")(1), True)
                If ElencoChiaviDDTFornitore Is Nothing Then Throw New Exception("er_RecuperaChiaviDDTNonEvaseCompletamenteVista_" & (AnagFornitore.Codice & "").Trim)

                ' Comma-separated lists of quoted order-row keys, built from the DDT rows and
                ' reset per causal. The quotes make Contains exact, so "'12'" does not match
                ' inside "'112'". For example, keys 12 and 15 give "'12','15',".
                Dim ElencoChiaviOrdGiaFatturati As String = ""
                Dim ElencoChiaviOrdTerGiaFatturati As String = ""

                ' Passed to every row insertion for this causal's DDT rows, then replaced with a
                ' fresh list before the order rows.
                Dim nextAutoNum As New ArrayList

                For Each ChiaveT As Object In ElencoChiaviDDTFornitore
                    Dim TestataFornitore As FunzioniDDTFornitore.TestataDDTFornitore = objFunzioniDDTFornitore.RecuperaTestataDDTFornitore(dbDataRead, CInt(ChiaveT))
                    If TestataFornitore.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTFornitore_" & ChiaveT)

                    'Recupero le righe del ddt del fornitore.
                    Dim RigaDAcquisto As FunzioniOrdiniAcquisto.RigaOrdineAcquisto = Nothing
                    Dim RigaOrdTer As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = Nothing
                    ' Integer codes of the order types whose DDT rows are accepted, e.g.
                    ' "a,b,c,d". Rows of other types are not returned.
                    Dim TipOrd As String = CType(TipoOrdine.OrdineAcquisto, Integer) & "," & CType(TipoOrdine.VAR_NonDefinito, Integer) & "," & CType(TipoOrdine.OrdineContoTerzi, Integer) & "," & CType(TipoOrdine.OrdineContoVisione, Integer)
                    ' Unlike the other reads, DDT rows are read through the transactional
                    ' connection.
                    Dim ElencoRigheDDTFornitore As ArrayList = objFunzioniDDTFornitore.RecuperaRigheDDTFornitore(DBData, DBDataTran, TestataFornitore.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, False, TipOrd, "", FiltroMagazzino, "")

                    'Ora che ho la testata del DDT del fornitore posso ottenere le righe da depositare in fattura.
                    If ElencoRigheDDTFornitore IsNot Nothing AndAlso ElencoRigheDDTFornitore IsNot DBNull.Value AndAlso ElencoRigheDDTFornitore.Count > 0 Then
                        For Each Elemento As FunzioniDDTFornitore.RigaDDT In ElencoRigheDDTFornitore
                            'Ora posso controllare se la riga faceva parte di un ordine e, nel caso, memorizzare la chiave di testata all'interno della stringa e, al termine
                            'recuperare tutte le righe correlate a quella testata o testate e inserirle come righe ancora da depositare.
                            'Le righe degli ordini che fino a questo momento non hanno generato alcun documento di trasporto vengono fatturate successivamente.

                            IdRigaFat = 0
                            ContoRigaF = ""
                            RigaDAcquisto = Nothing
                            RigaOrdTer = Nothing
                            MadeInRow = ""
                            OriPref = FunzioniProdotti.OriginePreferenziale.NonImpostato

                            ' Every DDT row tied to a purchase or work order records that order
                            ' row. The order-row pass then leaves it out, so the same row is not
                            ' invoiced twice.
                            If Elemento.TipoOrdine = TipoOrdine.OrdineAcquisto Then
                                If ElencoChiaviOrdGiaFatturati.Contains("'" & Elemento.ChiaveRigaOrdine & "'") = False Then ElencoChiaviOrdGiaFatturati = ElencoChiaviOrdGiaFatturati & "'" & Elemento.ChiaveRigaOrdine & "',"
                            ElseIf Elemento.TipoOrdine = TipoOrdine.OrdineContoTerzi Then
                                If ElencoChiaviOrdTerGiaFatturati.Contains("'" & Elemento.ChiaveRigaOrdine & "'") = False Then ElencoChiaviOrdTerGiaFatturati = ElencoChiaviOrdTerGiaFatturati & "'" & Elemento.ChiaveRigaOrdine & "',"
                            End If

                            Dim IVAOrdCliOr As String = ""
                            ' VAT code precedence: the linked order row's code when the row comes
                            ' from an order; otherwise the supplier's VAT assignment for the
                            ' article or brand.
                            If Elemento.ChiaveRigaOrdine > 0 AndAlso Elemento.TipoOrdine = TipoOrdine.OrdineAcquisto Then
                                RigaDAcquisto = objFunzioniOrdiniAcquisto.RecuperaRigaOrdineAcquisto(dbDataRead, Elemento.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                If RigaDAcquisto.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & Elemento.ChiaveRigaOrdine)
                                IVAOrdCliOr = RigaDAcquisto.CodiceIVA
                            ElseIf Elemento.ChiaveRigaOrdine > 0 AndAlso Elemento.TipoOrdine = TipoOrdine.OrdineContoTerzi Then
                                RigaOrdTer = objFunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(dbDataRead, Elemento.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                If RigaOrdTer.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & Elemento.ChiaveRigaOrdine)
                                IVAOrdCliOr = RigaOrdTer.CodiceIVA
                            Else
                                Dim CodiceArticolo As String = ""
                                Dim CodiceMarca As String = ""

                                ' Only article and brand rows set a code for the VAT lookup. Other
                                ' row types query with both left empty.
                                Select Case Elemento.TipoRiga
                                    Case TipoRigaCicloAttivo.Articoli
                                        CodiceArticolo = Elemento.Prodotto
                                    Case TipoRigaCicloAttivo.Marche
                                        CodiceMarca = Elemento.Prodotto
                                End Select

                                'Recupero il codice iva delle righe senza ordine da Assos.
                                Dim AssICO As FunzioniAnagrafiche.AssoggettamentoFiscale = objFunzioniListini.RecuperaAssoggettamentoIva(dbDataRead, Elemento.Fornitore, CodiceArticolo, CodiceMarca, 0, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
                                IVAOrdCliOr = (AssICO.Codice & "").Trim

                            End If

                            'Effettuo l'inserimento della riga considerando che può essere un componente che riconduce ad un ordine.
                            If oFunzioniPW.CalcolaContiCont(dbDataRead, FunzioniAnagrafiche.TipoCausale.Acquisto, Elemento.TipoRiga, ContoRigaF, "", "", Elemento.Prodotto, Elemento.MagazzinoDestinazione, Elemento.Causale, False, False, AnagFornitore.Codice) = False Then Throw New Exception("er_CalcolaContiCont")
                            ' Made-in and preferential origin are looked up only for article rows.
                            ' Other rows keep the empty and NonImpostato values set above.
                            If Elemento.TipoRiga = TipoRigaCicloAttivo.Articoli Then
                                If objFunzioniAnagrafiche.RecuperaMadeInOriPrefEU(dbDataRead, Elemento.Prodotto, MadeInRow, OriPref) = False Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & Elemento.Prodotto)
                            End If
                            IdRigaFat = InserisciRigaFatturaFornitore(DBData, DBDataTran, dbDataRead, AnagFornitore.Tipo, AnagFornitore.Codice, Elemento.Prodotto, Elemento.UnitaMisura, Elemento.Quantita, CDbl(Elemento.PrezzoInValutaDDT), TestataFatFor.Chiave _
                                                                      , Elemento.ChiaveDDT, Elemento.Chiave, Elemento.ChiaveOrdine, Elemento.TipoOrdine, Elemento.ChiaveRigaOrdine, False, True, True _
                                                                      , Elemento.DescProdotto, Elemento.TipoRiga, Elemento.CodiceCommessa, IVAOrdCliOr, Elemento.CentroDiCosto, Elemento.VoceDiCosto _
                                                                      , ContoRigaF, False, Elemento.MagazzinoDestinazione, Elemento.KKit, nextAutoNum, MadeInRow, OriPref, FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare, 0, False, 0)
                            ' The row takes its quantity and DDT currency price from the DDT row.
                            ' It is linked to the DDT, the DDT row, and the order and order row
                            ' when present.
                            If IdRigaFat <= 0 Then Throw New Exception("er_InserisciRigaFatturaFornitore_" & Elemento.Chiave)

                            'Trasferisco le note dall'ordine alla riga della fattura.
                            Dim Notel As ArrayList = objFunzioniDDTFornitore.PrelevaNoteRigaDDT(dbDataRead, Elemento.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            ' Every note of the DDT row is copied to the new invoice row. A single
                            ' failed note aborts the whole invoice.
                            If Notel.Count > 0 Then
                                For Each Chiave As FunzioniCommenti.Nota In Notel
                                    If InserisciNotaRigaFattura(DBData, DBDataTran, IdRigaFat, TestataFatFor.Chiave, Chiave.pa, True, False, False) = False Then Throw New Exception("er_InserisciNotaRigaInTransito_Da_KROWDDT" & Elemento.Chiave)
                                Next
                            End If
                        Next
                    End If
                Next

                ' Removes the trailing comma so the lists can be passed as exclusion lists, e.g.
                ' "'12','15'," becomes "'12','15'".
                If (ElencoChiaviOrdGiaFatturati & "").Trim.EndsWith(",") Then
                    ElencoChiaviOrdGiaFatturati = ElencoChiaviOrdGiaFatturati.Remove(ElencoChiaviOrdGiaFatturati.Length - 1, 1)
                End If
                If (ElencoChiaviOrdTerGiaFatturati & "").Trim.EndsWith(",") Then
                    ElencoChiaviOrdTerGiaFatturati = ElencoChiaviOrdTerGiaFatturati.Remove(ElencoChiaviOrdTerGiaFatturati.Length - 1, 1)
                End If

                'A ciascuno di questi ordini posso depositare in fattura quella percentuale di riga che non sia ancora evasa.
                nextAutoNum = New ArrayList()

                Dim NoteOrdine As ArrayList = Nothing

                ElencoRigheOrdiniFornitore = objFunzioniDDTFornitore.RecuperaRigheOrdiniFornitoreNoFatt(dbDataRead, (AnagFornitore.Codice & "").Trim, False, FunzioniCommenti.ModalitaRestituzioneNota.Html _
                                                                                                                    , CausEle.Codice, CType(FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto.NonIniziata, Integer) & "," & FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto.Parziale, "", FiltroMagazzino, 0, FiltroDataDocDa, FiltroDataDocA _
                                                                                                                    , ElencoChiaviOrdGiaFatturati, ElencoChiaviOrdTerGiaFatturati, (ModPag & "").Trim, CausFat.TipoCausale, "")
                ' These are order rows not yet invoiced, in state NonIniziata or Parziale,
                ' excluding the order rows already reached through DDTs above.
                If ElencoRigheOrdiniFornitore Is Nothing Then Throw New Exception("er_RecuperaRigheOrdiniFornitoreNoFatt_" & (AnagFornitore.Codice & "").Trim)

                'Se non ci sono righe da depositare in fattura ricavate dai DDT salto ed esco, ma tengo conto delle chiavi degli ordini di acquisto da non
                'includere successivamente.
                For Each Elemento_OF As FunzioniDDTFornitore.RigaOrdineFornitore In ElencoRigheOrdiniFornitore

                    IdRigaFat = 0
                    ContoRigaF = ""
                    MadeInRow = ""
                    OriPref = FunzioniProdotti.OriginePreferenziale.NonImpostato
                    ' Each order row is checked against the exclusion list again. Only rows whose
                    ' invoicing has not started are inserted; partially invoiced rows are fetched
                    ' but skipped here.
                    Select Case Elemento_OF.TipoOrdine
                        Case TipoOrdine.OrdineAcquisto
                            If ElencoChiaviOrdGiaFatturati.Contains("'" & CStr(Elemento_OF.ObjRigaOrdAcq.Chiave) & "'") = False Then
                                If Elemento_OF.ObjRigaOrdAcq.AvanzamentoFatturazione = FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto.NonIniziata Then
                                    If oFunzioniPW.CalcolaContiCont(dbDataRead, FunzioniAnagrafiche.TipoCausale.Acquisto, Elemento_OF.ObjRigaOrdAcq.TipoRiga, ContoRigaF, "", "", Elemento_OF.ObjRigaOrdAcq.Prodotto, Elemento_OF.ObjRigaOrdAcq.Magazzino, Elemento_OF.ObjRigaOrdAcq.Causale, False, False, AnagFornitore.Codice) = False Then Throw New Exception("er_CalcolaContiCont")
                                    If Elemento_OF.ObjRigaOrdAcq.TipoRiga = TipoRigaCicloAttivo.Articoli Then
                                        If objFunzioniAnagrafiche.RecuperaMadeInOriPrefEU(dbDataRead, Elemento_OF.ObjRigaOrdAcq.Prodotto, MadeInRow, OriPref) = False Then Throw New Exception("er_RecuperaMadeInOriPrefEU_ " & Elemento_OF.ObjRigaOrdAcq.Prodotto)
                                    End If
                                    ' Quantity, price, VAT, cost centre and cost item all come
                                    ' from the purchase order row. DDT keys are 0 because no
                                    ' transport document is involved.
                                    IdRigaFat = InserisciRigaFatturaFornitore(DBData, DBDataTran, dbDataRead, AnagFornitore.Tipo, AnagFornitore.Codice, Elemento_OF.ObjRigaOrdAcq.Prodotto, Elemento_OF.ObjRigaOrdAcq.UnitaMisura, CType(Elemento_OF.ObjRigaOrdAcq.Quantita, Double), CType(Elemento_OF.ObjRigaOrdAcq.Prezzo, Double), TestataFatFor.Chiave _
                                                                                  , 0, 0, Elemento_OF.ObjRigaOrdAcq.ChiaveOrdine, TipoOrdine.OrdineAcquisto, Elemento_OF.ObjRigaOrdAcq.Chiave, False, False, True _
                                                                                  , Elemento_OF.ObjRigaOrdAcq.DescProdotto, Elemento_OF.ObjRigaOrdAcq.TipoRiga, Elemento_OF.ObjRigaOrdAcq.CodiceCommessa, Elemento_OF.ObjRigaOrdAcq.CodiceIVA, Elemento_OF.ObjRigaOrdAcq.CentroDiCosto, Elemento_OF.ObjRigaOrdAcq.VoceDiCosto, ContoRigaF, False, Elemento_OF.ObjRigaOrdAcq.Magazzino, Elemento_OF.ObjRigaOrdAcq.KKit, nextAutoNum, MadeInRow, OriPref, FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare, 0, False, 0)
                                    If IdRigaFat <= 0 Then Throw New Exception("er_InserisciRigaFatturaFornitoreDaOrdAcq_" & Elemento_OF.ObjRigaOrdAcq.Chiave)

                                    'Trasferisco le note dall'ordine alla riga della fattura.
                                    NoteOrdine = objFunzioniOrdiniAcquisto.RecuperaNoteRigaOrdine(dbDataRead, Elemento_OF.ObjRigaOrdAcq.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                    ' Notes of the purchase order row go onto the invoice row,
                                    ' with the same abort-on-failure rule as the DDT notes.
                                    If NoteOrdine.Count > 0 Then
                                        For Each Chiave As FunzioniCommenti.Nota In NoteOrdine
                                            If InserisciNotaRigaFattura(DBData, DBDataTran, IdRigaFat, TestataFatFor.Chiave, Chiave.pa, True, False, False) = False Then Throw New Exception("er_InserisciNotaRiga_Da_KROWORAC" & Elemento_OF.ObjRigaOrdAcq.Chiave)
                                        Next
                                    End If
                                End If
                            End If
                        ' Same handling for work order rows, except that no kit key is passed (0).
                        Case TipoOrdine.OrdineContoTerzi
                            If ElencoChiaviOrdTerGiaFatturati.Contains("'" & CStr(Elemento_OF.ObjRigaOrdTer.Chiave) & "'") = False Then
                                If Elemento_OF.ObjRigaOrdTer.AvanzamentoFatturazione = FunzioniOrdiniContoLavoro.AvanzamentoOrdineContoLavoro.NonIniziata Then
                                    If oFunzioniPW.CalcolaContiCont(dbDataRead, FunzioniAnagrafiche.TipoCausale.Acquisto, Elemento_OF.ObjRigaOrdTer.TipoRiga, ContoRigaF, "", "", Elemento_OF.ObjRigaOrdTer.Prodotto, Elemento_OF.ObjRigaOrdTer.Magazzino, Elemento_OF.ObjRigaOrdTer.Causale, False, False, AnagFornitore.Codice) = False Then Throw New Exception("er_CalcolaContiCont")
                                    If Elemento_OF.ObjRigaOrdTer.TipoRiga = TipoRigaCicloAttivo.Articoli Then
                                        If objFunzioniAnagrafiche.RecuperaMadeInOriPrefEU(dbDataRead, Elemento_OF.ObjRigaOrdTer.Prodotto, MadeInRow, OriPref) = False Then Throw New Exception("er_RecuperaMadeInOriPrefEU_ " & Elemento_OF.ObjRigaOrdTer.Prodotto)
                                    End If
                                    ' The work order row supplies quantity, price, VAT code and
                                    ' costing data. The order type passed is OrdineContoTerzi.
                                    IdRigaFat = InserisciRigaFatturaFornitore(DBData, DBDataTran, dbDataRead, AnagFornitore.Tipo, AnagFornitore.Codice, Elemento_OF.ObjRigaOrdTer.Prodotto, Elemento_OF.ObjRigaOrdTer.UnitaMisura, CType(Elemento_OF.ObjRigaOrdTer.Quantita, Double), CType(Elemento_OF.ObjRigaOrdTer.Prezzo, Double), TestataFatFor.Chiave _
                                                                                  , 0, 0, Elemento_OF.ObjRigaOrdTer.ChiaveOrdine, TipoOrdine.OrdineContoTerzi, Elemento_OF.ObjRigaOrdTer.Chiave, False, False, True _
                                                                                  , Elemento_OF.ObjRigaOrdTer.DescProdotto, Elemento_OF.ObjRigaOrdTer.TipoRiga, Elemento_OF.ObjRigaOrdTer.CodiceCommessa, Elemento_OF.ObjRigaOrdTer.CodiceIVA, Elemento_OF.ObjRigaOrdTer.CentroDiCosto, Elemento_OF.ObjRigaOrdTer.VoceDiCosto, ContoRigaF, False, Elemento_OF.ObjRigaOrdTer.Magazzino, 0, nextAutoNum, MadeInRow, OriPref, FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare, 0, False, 0)
                                    If IdRigaFat <= 0 Then Throw New Exception("er_InserisciRigaFatturaFornitoreDaOrdTer_" & Elemento_OF.ObjRigaOrdTer.Chiave)

                                    'Trasferisco le note dall'ordine alla riga della fattura.
                                    NoteOrdine = objFunzioniOrdiniContoLavoro.RecuperaNoteRigaOrdine(dbDataRead, Elemento_OF.ObjRigaOrdTer.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                    ' Notes of the work order row are copied like the others, and
                                    ' any failed insert aborts.
                                    If NoteOrdine.Count > 0 Then
                                        For Each Chiave As FunzioniCommenti.Nota In NoteOrdine
                                            If InserisciNotaRigaFattura(DBData, DBDataTran, IdRigaFat, TestataFatFor.Chiave, Chiave.pa, True, False, False) = False Then Throw New Exception("er_InserisciNotaRiga_Da_KROWORTE" & Elemento_OF.ObjRigaOrdTer.Chiave)
                                        Next
                                    End If

                                End If
                            End If
                    End Select
                Next
            End While
            ' The header update runs once, after all causals' rows are in, in the
            ' "fatturazionesingola" mode. VAT exemption recalculation then runs in "inserimento"
            ' mode with the same parameters; a False from either aborts.
            If AggiornaTestataFatturaFornitore(DBData, DBDataTran, dbDataRead, Idx, True, "fatturazionesingola", True, True, True, True) = False Then Throw New Exception("er_AggiornaTestataFatturaFornitore_" & Idx)

            'Controllo se ci sono cofigurazioni per abilitare le esenzioni IVA e si prova a inserirle
            If RicalcolaEsenzioneIVA(dbDataRead, DBData, DBDataTran, TestataFatFor.Chiave, "inserimento", Nothing, ParameterINIClienti) = False Then Throw New Exception("er_RicalcolaEsenzioneIVA" & TestataFatFor.Chiave)

            ' Summary line for the caller, e.g. "FT12 - F001 - causale ACQ - modpag RB30 - cigcup
            ' CIG1_CUP1". Each label comes from Language, or falls back to its key when missing.
            Dim stringaCreati As String = ""
            stringaCreati = NumeroFattura & " - " & AnagFornitore.Codice & " - "
            If Language.ContainsKey("causale") Then
                stringaCreati = stringaCreati & Language("causale")
            Else
                stringaCreati = stringaCreati & "causale"
            End If
            stringaCreati = stringaCreati & " " & CausaleFat & " - "
            If Language.ContainsKey("modpag") Then
                stringaCreati = stringaCreati & Language("modpag")
            Else
                stringaCreati = stringaCreati & "modpag"
            End If
            stringaCreati = stringaCreati & " " & (ModPagRec.Codice & "").Trim & " - "
            If Language.ContainsKey("cigcup") Then
                stringaCreati = stringaCreati & Language("cigcup")
            Else
                stringaCreati = stringaCreati & "cigcup"
            End If
            stringaCreati = stringaCreati & " " & CigCup
            ' Added only on success. A failed invoice reaches the Catch before this point and adds
            ' nothing.
            FattureCreate.Add(stringaCreati)

            ' Return the key of the new invoice header to the caller.
            Return Idx

        Catch ex As Exception
            ' Every exception, including the "er_" codes thrown above, is logged with the current
            ' user and collapsed into -1. The error text never reaches the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

End Class
