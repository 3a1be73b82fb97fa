' Posts supplier invoices, given as a comma-separated list of keys, as accounting rows in the
' GVCO200F table of an ODBC destination database. Each invoice runs in its own pair of
' transactions: one on a company-database connection that this function opens itself, and one on
' DBDest. The function loads the header and then resolves the supplier, causes, VAT register and
' bank. It clears earlier postings, picks the next registration number and inserts the header,
' counterpart, VAT and withholding rows. It then marks the invoice as sent, rebuilds its payment
' schedule when untouched and commits. A failed invoice is logged and rolled back while the loop
' goes on, and progress is reported to a job monitor through DBsys.
Imports TelnoVan
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.Odbc
Imports PWPasswordManager
Imports System.Web

Partial Public Class FunzioniContabilita

#Region "Transfer Contabilita"

    ''' <summary>
    ''' Returns True when the key list is empty or the loop finishes, even if some invoices failed
    ''' and were rolled back. It returns False only when something outside the per-invoice block
    ''' throws, such as opening the connection, loading the lookup tables or the first job-monitor
    ''' update. The caller owns DBDest, DbDataRead and DBsys, and this function never closes them.
    ''' </summary>
    Private Function AS400_ACG_TransfFor(ByRef DBDest As OdbcConnection, ByRef DbDataRead As OdbcConnection, ByRef DBsys As OdbcConnection, ByVal ListaChiaviFatt As String, ByRef Errore As String, ByVal UtenteNotifica As String, ByVal ChiaveTask As Integer) As Boolean
        '-----------------------------------------------------------------------------------------
        '   DATA CREAZIONE: 25/02/2014
        '   DATA MODIFICA: 
        '   DESCRIZIONE: transfer contabilita di acquisto
        '-----------------------------------------------------------------------------------------
        Dim DbDataVar As New OdbcConnection
        Dim query As String = ""
        ' Both transactions are declared outside the loop so the per-invoice Catch can roll them
        ' back; TLock belongs to DbDataVar and TLock2 to DBDest.
        Dim TLock As OdbcTransaction = Nothing
        Dim TLock2 As OdbcTransaction = Nothing
        Try
            ' A private connection to the company database is opened here so this function can
            ' hold its own transaction for invoice reads and updates, separate from the read-only
            ' DbDataRead.
            DbDataVar.ConnectionString = Me.Login.DBAziendaString
            DbDataVar.Open()

            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Me.Login)
            Dim FunzioniFattureFornitori As New FunzioniFattureFornitore(Me.Login)
            Dim FunzioniElementi As New FunzioniElementi(Me.Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Me.Login)

            Dim anagrafica As New FunzioniElementi.AnagraficaElementi
            Dim objCausale As New FunzioniAnagrafiche.CausaleAcquisto
            Dim objCausaleFisc As New FunzioniAnagrafiche.CausaleContabile
            Dim objRegIva As New FunzioniAnagrafiche.RegistroIVA
            Dim objFattura As New FunzioniFattureFornitore.TestataFatturaFornitore

            Dim listaCoGeTestata As ArrayList = Nothing
            Dim listaCogeImposte As ArrayList = Nothing
            Dim CodiceConto As String = ""
            Dim IdNumReg As Integer = 0
            Dim Valuta As String = ""
            Dim TotGen As Decimal = 0

            ' Caches supplier master records by trimmed code for the whole call, so a supplier
            ' that appears on several invoices is fetched only once.
            Dim hashElementi As New Hashtable
            ' The purchase causes, accounting causes and VAT registers are loaded once before the
            ' loop, so every invoice in the call is checked against the same snapshot.
            Dim hashCausaliAcq As SortedList = Me.FunzioniAnagrafiche.RecuperaHashCausaliAcquisto(DbDataRead)
            Dim hashCausaliCont As Dictionary(Of String, FunzioniAnagrafiche.CausaleContabile) = Me.FunzioniAnagrafiche.RecuperaHashCausaliContabili(DbDataRead)
            Dim HashRegIVA As Dictionary(Of String, FunzioniAnagrafiche.RegistroIVA) = Me.FunzioniAnagrafiche.RecuperaHashRegIva(DbDataRead, "")
            Dim AbiBanca As String = ""
            Dim CabBanca As String = ""
            Dim DescBanca As String = "."
            Dim objBanca As New FunzioniAnagrafiche.Banca
            Dim FlagFatDaInserire As Boolean = True
            Dim listaScad As ArrayList = Nothing

            Dim dbCmd As OdbcCommand = Nothing
            Dim sqlQuery As String
            Dim res As Object = Nothing
            ' Library prefix put in front of the destination table name when building queries.
            Dim libName As String = "ACG_DAIV3"
            ' Counts invoices committed so far; it is reported as "done-total", for example "3-10"
            ' after three of ten keys.
            Dim completedJobs As Integer = 0 'contatore dei processi completati
            '------------------------------FATTURE-------------------------------
            If (ListaChiaviFatt Is Nothing OrElse ListaChiaviFatt.Trim = "") Then Return True
            If ChiaveTask > 0 Then
                ' The total is the raw count of split items, including blank or "null" entries
                ' that the loop skips. For example, "5,,7" reports a total of 3, so the done count
                ' may never reach it. If this first update fails, the outer Catch makes the
                ' function return False.
                If Not FunzioniPegasoWeb.aggJobMonitorState(DBsys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, completedJobs & "-" & ListaChiaviFatt.Trim.Split(",").Count, "") Then
                    Errore = "er_aggJobMonitorState"
                    Throw New Exception("er_aggJobMonitorState")
                End If
            End If

            For Each chiaveFatt As String In ListaChiaviFatt.Trim.Split(",")
                ' Empty items and the literal text "null" are skipped silently and do not count as
                ' completed.
                If (chiaveFatt.Trim <> "" AndAlso chiaveFatt.Trim <> "null") Then
                    Try
                        ' A fresh pair of transactions is started for each invoice, so each
                        ' invoice is committed or rolled back on its own.
                        TLock = DbDataVar.BeginTransaction()
                        TLock2 = DBDest.BeginTransaction()

                        ' A key that is not numeric makes Integer.Parse throw; the inner Catch
                        ' then skips just that invoice.
                        objFattura = FunzioniFattureFornitori.RecuperaTestataFatturaFornitore(DbDataVar, TLock, Integer.Parse(chiaveFatt.Trim))
                        If objFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & Integer.Parse(chiaveFatt.Trim))

                        'Aggiornamento Totali forzati x Cliente
                        Dim eseguiRicalcoloTotaliForzatiFat As Boolean = False
                        Dim eseguiRicalcoloContrAnalitFat As Boolean = False
                        ' Totals are recalculated only when they were not forced, and the analytic
                        ' split only when it has not been done yet; if neither applies, no update
                        ' is made.
                        If objFattura.TotaliForzati = False Then eseguiRicalcoloTotaliForzatiFat = True
                        If objFattura.EseguitoSUddCoan = False Then eseguiRicalcoloContrAnalitFat = True

                        If eseguiRicalcoloTotaliForzatiFat OrElse eseguiRicalcoloContrAnalitFat Then
                            ' The header is read again after the update so the postings below use
                            ' the values the update wrote, inside the same transaction.
                            If Not FunzioniFattureFornitori.AggiornaTestataFatturaFornitore(DbDataVar, TLock, DbDataRead, Integer.Parse(chiaveFatt.Trim), False, "transfercontabilita", True, False, eseguiRicalcoloTotaliForzatiFat, eseguiRicalcoloContrAnalitFat) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & chiaveFatt.Trim)
                            objFattura = FunzioniFattureFornitori.RecuperaTestataFatturaFornitore(DbDataVar, TLock, Integer.Parse(chiaveFatt.Trim))
                            If objFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & Integer.Parse(chiaveFatt.Trim))
                        End If

                        ' An invoice without a supplier code is rejected, because the supplier
                        ' record supplies the account and the bank default.
                        If objFattura.CodiceElemento.Trim <> "" Then
                            If hashElementi.ContainsKey(objFattura.CodiceElemento.Trim) Then
                                anagrafica = hashElementi.Item(objFattura.CodiceElemento.Trim)
                            Else
                                anagrafica = FunzioniElementi.PrelevaAnagraficaElementi(DbDataRead, objFattura.CodiceElemento.Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                                ' An empty code in the returned record means the supplier was not
                                ' found, so nothing is cached for it.
                                If anagrafica.Codice.Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & objFattura.CodiceElemento.Trim)
                                hashElementi.Add(objFattura.CodiceElemento.Trim, anagrafica)
                            End If
                        Else
                            Throw New Exception("er_vuoto_objFattura.CodiceElementoe_" & objFattura.Chiave)
                        End If

                        ' The cause chain runs purchase cause, then accounting cause, then the VAT
                        ' register named by that accounting cause. Each must be present in its
                        ' lookup table and have a non-empty code, or the invoice is rejected.
                        If Not hashCausaliAcq.ContainsKey(objFattura.Causale) Then Throw New Exception("er_hashCausali_" & objFattura.Causale)
                        objCausale = hashCausaliAcq.Item(objFattura.Causale)
                        If objCausale.Codice.Trim = "" Then Throw New Exception("er_objCausale_" & objFattura.Causale)

                        If Not hashCausaliCont.ContainsKey(objFattura.CausCont.Trim) Then Throw New Exception("er_hashCausaliCont_" & objFattura.CausCont.Trim)
                        objCausaleFisc = hashCausaliCont.Item(objFattura.CausCont.Trim)
                        If objCausaleFisc.Codice.Trim = "" Then Throw New Exception("er_objCausaleFisc_" & objFattura.CausCont.Trim)

                        If Not HashRegIVA.ContainsKey(objCausaleFisc.CodRegIva.Trim) Then Throw New Exception("er_hashRegIva_" & objCausaleFisc.CodRegIva)
                        objRegIva = HashRegIVA.Item(objCausaleFisc.CodRegIva.Trim)
                        If objRegIva.Codice.Trim = "" Then Throw New Exception("er_ObjRegIva_" & objCausaleFisc.CodRegIva.Trim)

                        'recupetazione delle info bancarie
                        AbiBanca = ""
                        ' The bank fields are reset for each invoice so that one invoice's bank
                        ' data never carries over to the next.
                        CabBanca = ""
                        DescBanca = "."
                        ' The bank on the invoice takes priority over the supplier's default bank.
                        ' A bank code that cannot be resolved rejects the invoice rather than
                        ' posting without bank data.
                        If (objFattura.Chiave > 0 AndAlso objFattura.BancaFornitore.Trim <> "") Then
                            objBanca = Me.FunzioniAnagrafiche.RecuperaBanca(DbDataRead, objFattura.BancaFornitore)
                            If objBanca.Codice.Trim = "" Then Throw New Exception("er_RecuperaBanca_" & objFattura.BancaFornitore & "_kFat_" & objFattura.Chiave & "_Ele_" & anagrafica.Codice)
                            AbiBanca = objBanca.Abi
                            CabBanca = objBanca.Cab
                            DescBanca = objBanca.Descrizione
                        ElseIf anagrafica.AttributiFinanziari.Banca.Trim <> "" Then
                            objBanca = Me.FunzioniAnagrafiche.RecuperaBanca(DbDataRead, anagrafica.AttributiFinanziari.Banca)
                            If objBanca.Codice.Trim = "" Then Throw New Exception("er_RecuperaBanca_" & anagrafica.AttributiFinanziari.Banca & "_kFat_" & objFattura.Chiave & "_Ele_" & anagrafica.Codice)
                            AbiBanca = objBanca.Abi
                            CabBanca = objBanca.Cab
                            DescBanca = objBanca.Descrizione
                        End If
                        ' The description is kept only when the resolved bank has neither an ABI
                        ' nor a CAB. With no bank at all it stays ".", and when ABI or CAB is set
                        ' it is cleared.
                        If AbiBanca <> "" OrElse CabBanca <> "" Then DescBanca = ""

                        '------------------------------------------ CANCELLAZIONE CONTABILITA OTS PRECEDENTE ------------------------------------------
                        Dim NumFatProt As String = Utility.ValidateString(objFattura.Numero, TelnoVan.TelnoVan.MatchType.AlphaNumericNoBlankNoPoint)
                        ' Only the last six characters of the validated number are kept. For
                        ' example, "A1234567" becomes "234567", and this value is used both for
                        ' the deletion of old postings and for the new rows.
                        If NumFatProt.Trim.Length > 6 Then NumFatProt = NumFatProt.Substring(NumFatProt.Length - 6, 6)
                        ' Deleting earlier postings for this number and supplier account in the
                        ' invoice's year must come before the inserts. A re-sent invoice then
                        ' replaces its old entries instead of adding a second copy.
                        If Not Me.AS400_ACG_TransfFor_ann(DBDest, TLock2, libName, NumFatProt, anagrafica.AttributiFinanziari.ContoStandard.Trim, CInt(objFattura.Data.ToString.Substring(0, 4))) Then Throw New Exception("er_AS400_ACG_TransfFor_ann")

                        '------------------------------------------ RECUPERO GVCO200 ------------------------------------------
                        Dim NumRegGVCO As Integer = 0
                        ' The next registration number is the highest NUREG for the invoice year
                        ' plus one. The query runs inside TLock2 after the deletion, so rows
                        ' removed above no longer count.
                        query = "SELECT MAX(NUREG) FROM "
                        If (libName <> "") Then query &= libName & "."
                        query &= "GVCO200F WHERE AARIF=?"

                        dbCmd = New OdbcCommand(query, DBDest, TLock2)
                        ' The year is the first four characters of the invoice date's string form,
                        ' the same expression passed to the deletion call.
                        dbCmd.Parameters.AddWithValue("AARIF", objFattura.Data.ToString.Substring(0, 4))
                        res = dbCmd.ExecuteScalar()
                        ' MAX returns NULL when the year has no rows yet. In that case NumRegGVCO
                        ' stays 0; otherwise a stored maximum of 41 gives 42.
                        If Not res Is DBNull.Value Then
                            NumRegGVCO = Integer.Parse(CStr(res)) + 1
                        End If


                        'recupero dati cogeFatt
                        listaCoGeTestata = FunzioniFattureFornitori.RecuperaListaCoGeFattura(DbDataVar, TLock, objFattura.Chiave)
                        ' An invoice with no accounting lines or no tax lines is rejected instead
                        ' of being posted partly.
                        If listaCoGeTestata Is Nothing OrElse listaCoGeTestata.Count <= 0 Then Throw New Exception("er_RecuperaListaCoGeFattura_" & objFattura.Chiave)
                        'recupero cogeIVa
                        listaCogeImposte = FunzioniFattureFornitori.RecuperaListaCoGeImposteFat(DbDataVar, TLock, objFattura.Chiave)
                        If listaCogeImposte Is Nothing OrElse listaCogeImposte.Count <= 0 Then Throw New Exception("er_RecuperaListaCoGeImposteFat_" & objFattura.Chiave)

                        'recupero valuta
                        Valuta = CalcolaValuta(DbDataRead, objFattura.Valuta)

                        '------------------------------------------ CONTROPARTITE E IVA ------------------------------------------
                        If listaCoGeTestata.Count > 0 Then
                            ' IdNumReg numbers the rows within one registration starting from 1
                            ' and goes up after every insert. For example, one header, two
                            ' counterparts and one VAT line use numbers 1 to 4.
                            CodiceConto = ""
                            IdNumReg = 1
                            TotGen = 0
                            ' Lines that carry a customer-side account become header rows posted
                            ' on that account; CodiceConto keeps the last such account so the
                            ' withholding row below can reuse it. All other lines become
                            ' counterpart rows.
                            For Each objCoGe As FunzioniFattureFornitore.CoGeFattura In listaCoGeTestata
                                'CONTO A DARE
                                If objCoGe.ContoClie.Trim() <> "" Then
                                    CodiceConto = objCoGe.ContoClie.Trim
                                    'inserimento record su GVCO200
                                    If Not Me.AS400_ACG_TransfFor_GVCO_ins(DBDest, TLock2, libName, objFattura.Protocollo, objFattura.Numero, NumFatProt, objFattura.Data, objFattura.DataRegistrazione, objCausale, anagrafica, TipoMovContabile.Testata, NumRegGVCO, IdNumReg, CodiceConto, objCoGe.Importo, Decimal.Zero, "", Valuta, objFattura.Cambio, objFattura.ModalitaPagamento, AbiBanca, CabBanca, False, "", objCausaleFisc, objRegIva, objFattura.DataCompetenza, False) Then Throw New Exception("ER_contabilita_TESTATA")
                                    IdNumReg += 1
                                Else
                                    ' Gift lines go through the same counterpart insert, with the
                                    ' gift flag set to True.
                                    If objCoGe.Omaggio Then
                                        'inserimento record su GVCO200
                                        If Not Me.AS400_ACG_TransfFor_GVCO_ins(DBDest, TLock2, libName, objFattura.Protocollo, objFattura.Numero, NumFatProt, objFattura.Data, objFattura.DataRegistrazione, objCausale, anagrafica, TipoMovContabile.Contropartite, NumRegGVCO, IdNumReg, objCoGe.Contropartita.Trim, objCoGe.Importo, Decimal.Zero, "", Valuta, objFattura.Cambio, "", "", "", True, "", objCausaleFisc, Nothing, objFattura.DataCompetenza, False) Then Throw New Exception("ER_contabilita_CONTROPARTITA_OMAGGIO")
                                    Else
                                        'inserimento record su GVCO200
                                        If Not Me.AS400_ACG_TransfFor_GVCO_ins(DBDest, TLock2, libName, objFattura.Protocollo, objFattura.Numero, NumFatProt, objFattura.Data, objFattura.DataRegistrazione, objCausale, anagrafica, TipoMovContabile.Contropartite, NumRegGVCO, IdNumReg, objCoGe.Contropartita.Trim, objCoGe.Importo, Decimal.Zero, "", Valuta, objFattura.Cambio, "", "", "", False, "", objCausaleFisc, Nothing, objFattura.DataCompetenza, False) Then Throw New Exception("ER_contabilita_CONTROPARTITA")
                                    End If
                                    IdNumReg += 1
                                End If
                            Next
                            If listaCogeImposte.Count > 0 Then
                                ' VAT rows carry on the same IdNumReg sequence after the
                                ' counterparts and pass the taxable amount, the tax and the VAT
                                ' code.
                                For Each objCogeIva As FunzioniFattureFornitore.CoGeImposteFat In listaCogeImposte
                                    'IVA
                                    If Not Me.AS400_ACG_TransfFor_GVCO_ins(DBDest, TLock2, libName, objFattura.Protocollo, objFattura.Numero, NumFatProt, objFattura.Data, objFattura.DataRegistrazione, objCausale, anagrafica, TipoMovContabile.IVA, NumRegGVCO, IdNumReg, objCogeIva.ContoIva.Trim, objCogeIva.Importo, objCogeIva.Imposta, objCogeIva.CodIva, Valuta, objFattura.Cambio, "", "", "", False, "", objCausaleFisc, Nothing, objFattura.DataCompetenza, False) Then Throw New Exception("ER_contabilita_IVA")
                                    IdNumReg += 1
                                Next
                            End If
                        End If

                        '------------------------------------------ RITENUTA E ENACARCO ------------------------------------------
                        If objFattura.TotRitenuta <> 0 OrElse objFattura.TotEnasarco <> 0 Then
                            Dim RitenutaAcc As New FunzioniAnagrafiche.RitenutaAcconto
                            Dim CodiceRitAcc As String = ""
                            Dim CodConRitAcc As String = ""
                            Dim Enasarco As New FunzioniAnagrafiche.Enasarco
                            Dim CodiceEnasarco As String = ""
                            Dim CodConEnasarco As String = ""
                            ' The invoice rows are scanned for the first non-empty withholding
                            ' code and the first non-empty Enasarco code; the scan stops as soon
                            ' as both are found.
                            Dim objRigheFatt As ArrayList = FunzioniFattureFornitori.RecuperaRigheFatturaFornitore(DbDataVar, TLock, objFattura.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
                            If objRigheFatt IsNot Nothing AndAlso objRigheFatt IsNot DBNull.Value AndAlso objRigheFatt.Count > 0 Then
                                For Each objRigaFat As FunzioniFattureFornitore.RigaFattura In objRigheFatt
                                    If CodiceRitAcc.Trim <> "" AndAlso CodiceEnasarco.Trim <> "" Then Exit For
                                    If CodiceRitAcc.Trim = "" AndAlso objRigaFat.CodRitenuta.Trim <> "" Then CodiceRitAcc = objRigaFat.CodRitenuta.Trim
                                    If CodiceEnasarco.Trim = "" AndAlso objRigaFat.CodEnasarco.Trim <> "" Then CodiceEnasarco = objRigaFat.CodEnasarco.Trim
                                Next
                            End If
                            ' The withholding account comes from the withholding record and falls
                            ' back to the configured "CIRPEF" value. If both are empty, the
                            ' invoice is rejected.
                            If objFattura.TotRitenuta <> 0 Then
                                'recupero codiceConto ritenuta
                                RitenutaAcc = Me.FunzioniAnagrafiche.RecuperaRitenutaAccontoDaCodice(DbDataRead, CodiceRitAcc.Trim)
                                If RitenutaAcc.Codice.Trim = "" Then Throw New Exception("er_RecuperaRitenutaAccontoDaCodice_" & CodiceRitAcc.Trim)
                                CodConRitAcc = RitenutaAcc.ContoCOGE.Trim
                                If CodConRitAcc.Trim = "" Then
                                    CodConRitAcc = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DbDataRead, "CIRPEF")
                                    If CodConRitAcc.Trim = "" Then Throw New Exception("er_RecuperaValoreDefConfConta_CIRPEF")
                                End If
                            End If
                            ' The Enasarco account is resolved the same way, falling back to the
                            ' configured "CONTOENASARCO" value.
                            If objFattura.TotEnasarco <> 0 Then
                                'recupero codiceconto ENASARCO
                                Enasarco = Me.FunzioniAnagrafiche.RecuperaEnasarcoDaCodice(DbDataRead, CodiceEnasarco.Trim)
                                If Enasarco.Codice.Trim = "" Then Throw New Exception("er_RecuperaEnasarcoDaCodice_" & CodiceEnasarco.Trim)
                                CodConEnasarco = Enasarco.ContoCOGE.Trim
                                If CodConEnasarco.Trim = "" Then
                                    CodConEnasarco = FunzioniPegasoWeb.RecuperaValoreDefConfConta(DbDataRead, "CONTOENASARCO")
                                    If CodConEnasarco.Trim = "" Then Throw New Exception("er_RecuperaValoreDefConfConta_CONTOENASARCO")
                                End If
                            End If

                            'A)inserimento record su GVCO200 per ENANSRCO E RITENUTA
                            If Not Me.AS400_ACG_TransfFor_GVCO_ins(DBDest, TLock2, libName, objFattura.Protocollo, objFattura.Numero, NumFatProt, objFattura.Data, objFattura.DataRegistrazione, objCausale, anagrafica, TipoMovContabile.Contropartite, NumRegGVCO, IdNumReg, CodiceConto.Trim, objFattura.TotRitenuta + objFattura.TotEnasarco, Decimal.Zero, "", Valuta, objFattura.Cambio, "", "", "", False, "", objCausaleFisc, Nothing, objFattura.DataCompetenza, True) Then Throw New Exception("ER_contabilita_CONTROPARTITA")
                            IdNumReg += 1
                            ' Row A has already posted TotRitenuta + TotEnasarco on the account
                            ' kept in CodiceConto; rows B and C now post each amount on its own
                            ' account. For example, 200 withholding and 50 Enasarco give A = 250,
                            ' B = 200 and C = 50.
                            If objFattura.TotRitenuta <> 0 Then
                                'B)inserimento record su GVCO200 per RITENUTA
                                If Not Me.AS400_ACG_TransfFor_GVCO_ins(DBDest, TLock2, libName, objFattura.Protocollo, objFattura.Numero, NumFatProt, objFattura.Data, objFattura.DataRegistrazione, objCausale, anagrafica, TipoMovContabile.Contropartite, NumRegGVCO, IdNumReg, CodConRitAcc.Trim, objFattura.TotRitenuta, Decimal.Zero, "", Valuta, objFattura.Cambio, "", "", "", True, "", objCausaleFisc, Nothing, objFattura.DataCompetenza, True) Then Throw New Exception("ER_contabilita_CONTROPARTITARitenuta")
                                IdNumReg += 1
                            End If
                            If objFattura.TotEnasarco <> 0 Then
                                'C) inserimento record su GVCO200 per ENASARCO
                                If Not Me.AS400_ACG_TransfFor_GVCO_ins(DBDest, TLock2, libName, objFattura.Protocollo, objFattura.Numero, NumFatProt, objFattura.Data, objFattura.DataRegistrazione, objCausale, anagrafica, TipoMovContabile.Contropartite, NumRegGVCO, IdNumReg, CodConEnasarco.Trim, objFattura.TotEnasarco, Decimal.Zero, "", Valuta, objFattura.Cambio, "", "", "", True, "", objCausaleFisc, Nothing, objFattura.DataCompetenza, True) Then Throw New Exception("ER_contabilita_CONTROPARTITAEnasarco")
                                IdNumReg += 1
                            End If
                        End If

                        '------------------------------------------ aggiornamento GVCO100 ------------------------------------------
                        If Not FunzioniFattureFornitori.SettaFlagSentContabilita(DbDataVar, TLock, objFattura.Chiave, True) Then Throw New Exception("er_SettaFlagSentContabilita_" & objFattura.Chiave)

                        '------------------------------------------ SCADENZIARIO ------------------------------------------
                        'CREAZIONE DELLO SCADENZIARIO
                        FlagFatDaInserire = True
                        ' The supplier payment schedule is rebuilt only when none of its
                        ' instalments has been touched.
                        listaScad = FunzioniScadenziari.PrelevaScadenzeFattura(DbDataVar, TLock, objFattura.Chiave, FunzioniScadenziari.TipoScadenziario.Fornitore)
                        For Each objScad As FunzioniScadenziari.Scadenza In listaScad
                            'se l'avanzamento del pagamento è diverso dal valore iniziale
                            If objScad.AvanzamentoPagamento <> "N" OrElse objScad.LivelloSoll > 0 Then
                                FlagFatDaInserire = False
                                Exit For
                            End If
                        Next
                        If FlagFatDaInserire Then
                            If Not FunzioniScadenziari.InserisciScadenziario(DbDataRead, DbDataVar, TLock, objFattura.Chiave, FunzioniScadenziari.TipoScadenziario.Fornitore) Then Throw New Exception("er_InserisciScadenziarioFatturaVendita_" & objFattura.Chiave)
                        End If
                        ' The destination transaction is committed first and the company
                        ' transaction second; completedJobs is raised only after both commits
                        ' succeed.
                        TLock2.Commit()
                        TLock.Commit()

                        'aggiornamento stato processo
                        completedJobs += 1
                        If ChiaveTask > 0 Then
                            ' A failure here sets Errore, but the exception lands in the
                            ' per-invoice Catch, so the loop goes on and the function can still
                            ' return True.
                            If Not FunzioniPegasoWeb.aggJobMonitorState(DBsys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, completedJobs & "-" & ListaChiaviFatt.Trim.Split(",").Count, "") Then
                                Errore = "er_aggJobMonitorState"
                                Throw New Exception("er_aggJobMonitorState")
                            End If
                        End If
                    Catch ex As Exception
                        ' Any per-invoice failure is logged, and both transactions are rolled back
                        ' when they still hold a connection. The error is not copied into Errore,
                        ' and the loop moves on to the next key.
                        Utility.LogRecord(ex, "AS400_ACG_TransfFor")
                        If TLock IsNot Nothing AndAlso TLock.Connection IsNot Nothing Then TLock.Rollback()
                        If TLock2 IsNot Nothing AndAlso TLock2.Connection IsNot Nothing Then TLock2.Rollback()
                    End Try
                End If
            Next
            DbDataVar.Close()
            Return True
        Catch ex As Exception
            ' Reached only for failures outside the per-invoice block; the error is logged and
            ' False is returned.
            Utility.LogRecord(ex, "AS400_ACG_TransfFor")
            Return False
        Finally
            ' Closes the private connection on every exit path, including the early return for an
            ' empty list and any exception.
            If DbDataVar.State <> ConnectionState.Closed Then DbDataVar.Close()
        End Try
    End Function

#End Region


End Class
