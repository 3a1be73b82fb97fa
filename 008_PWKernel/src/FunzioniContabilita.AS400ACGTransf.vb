' Transfers sales invoices into the GVCO200F journal of an AS400 accounting library over ODBC, one
' invoice at a time, each under its own pair of transactions. AS400_ACG_Transf drives the run. For
' each invoice key it prepares and rereads the header, resolves the customer, sales reason, fiscal
' reason, VAT register and bank, then writes GVCO200F rows through AS400_ACG_Transf_GVCO_ins.
' Those rows share one registration number and take consecutive row numbers. The invoice is then
' flagged as sent, its customer payment schedule may be regenerated, and both sides commit. Two
' supplier-invoice helpers check a header's fiscal reason and mark already-transferred supplier
' rows as cancelled inside the caller's transaction.
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports System.Web
Imports System.Web.HttpContext
Imports Siberix.ReportWriter
Imports System.IO
Imports Ionic.Zip
Imports System.Data.Odbc
Partial Public Class FunzioniContabilita


#Region "TRANSFER CONTABILITA'"


    ''' <summary>
    ''' Returns False only when the opening setup or the first job-monitor update fails. A failure
    ''' on a single invoice is logged, that invoice's two transactions are rolled back, and the loop
    ''' moves on. So True does not mean every invoice was transferred. DBDest, DbDataRead and DBsys
    ''' belong to the caller and are left open; only the local DBData connection is opened and
    ''' closed here.
    ''' </summary>
    Private Function AS400_ACG_Transf(ByRef DBDest As OdbcConnection, ByRef DbDataRead As OdbcConnection, _
                                       ByRef DBsys As OdbcConnection, ByVal ListaChiaviFatt As String, _
                                       ByRef Errore As String, ByVal UtenteNotifica As String, _
                                       ByVal ChiaveTask As Integer, _
                                       ByVal ListaKFattBollo As String) As Boolean
        ' Reused for each SQL text built against the AS400 library.
        Dim strSQL As String = ""
        ' A separate connection of its own so that a transaction can be started on it for each
        ' invoice, next to the one on DBDest.
        Dim DBData As New OdbcConnection
        Dim TranData As OdbcTransaction = Nothing
        Dim TranDest As OdbcTransaction = Nothing

        Try
            'ridefinisco le connessioni ai db con connessioni multiple e quindi in grado di gestire le transazioni
            DBData.ConnectionString = Login.DBAziendaString
            ' Uses the company connection string from Login. If opening fails, control reaches the
            ' outer Catch and the function returns False.
            DBData.Open()

            Dim FunzionalitaPWB As New FunzioniPegasoWeb(Login)
            Dim FunzioniFatture As New FunzioniFattureVendita(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniScadenziari As New FunzioniScadenziari(Login)

            Dim AnagraficaEnte As New FunzioniElementi.AnagraficaElementi
            Dim objCausale As New FunzioniAnagrafiche.CausaleVendita
            Dim objCausaleFisc As New FunzioniAnagrafiche.CausaleContabile
            Dim objRegIva As New FunzioniAnagrafiche.RegistroIVA
            Dim objFattura As New FunzioniFattureVendita.TestataFatturaVendita

            ' Filled again for every invoice. Both lists must be non-empty or that invoice is
            ' abandoned.
            Dim ListaCoGeFattura As ArrayList = Nothing
            Dim ListaCoGeImposteFat As ArrayList = Nothing

            ' Remembers the customer account from the last accounting line that carries one.
            ' Autoinvoice tax rows use it as their account, so it is reset for every invoice.
            Dim ContoEnteSaldaco As String = ""
            ' Row counter within one registration. It restarts at 1 for each invoice and grows by
            ' one for every row actually written.
            Dim NumRiga As Integer = 0
            Dim ValutaAS400 As String = ""
            Dim Imponibile As Decimal = Decimal.Zero

            'hash di appoggio 
            Dim hashEnti As New Hashtable
            ' The three lookup tables are loaded once per run from DbDataRead. The per-invoice
            ' chain sales reason, then fiscal reason, then VAT register is resolved from memory; a
            ' missing key or an empty Codice throws for that invoice only.
            Dim hashCausali As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = Me.FunzioniAnagrafiche.RecuperaHashCausaliVendita(DbDataRead, "")
            Dim hashCausaliFisc As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleContabile) = Me.FunzioniAnagrafiche.RecuperaHashCausaliContabili(DbDataRead)
            Dim hashRegIva As Generic.Dictionary(Of String, FunzioniAnagrafiche.RegistroIVA) = Me.FunzioniAnagrafiche.RecuperaHashRegIva(DbDataRead, "")

            Dim aBI As String = ""
            Dim aCAB As String = ""
            Dim aDescBanca As String = "."

            Dim objBanca As New FunzioniAnagrafiche.Banca

            Dim ok As Boolean = True
            Dim ListaSchede As ArrayList = Nothing

            Dim cmdA As OdbcCommand = Nothing
            Dim retAdd As Object = Nothing

            ' stringa libreria AS400
            Dim LibreriaAS400 As String = "ACG_DAIV3"
            ' Count of invoices committed so far. It feeds the "done-total" progress text.
            Dim cont = 0
            ' A null or blank key list skips all work and the function still returns True.
            If If(ListaChiaviFatt, "").Trim <> "" Then
                'aggiorno lo stato se gira in automatico, controllando quali trasferimenti devo fare
                If ChiaveTask > 0 Then
                    ' Progress text is the committed count and the number of comma-separated
                    ' entries, e.g. "0-5" for five keys. Blank entries are included in that total.
                    If Not FunzionalitaPWB.aggJobMonitorState(DBsys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, cont & "-" & If(ListaChiaviFatt, "").Trim.Split(",").Count, "") Then
                        Errore = "er_aggJobMonitorState"
                        Throw New Exception("er_aggJobMonitorState")
                    End If
                End If
                ' Entries that are blank or the literal "null" are skipped. A non-numeric entry
                ' makes Integer.Parse throw inside the per-invoice Try, so only that entry is
                ' lost.
                For Each ChiaveFattura As String In If(ListaChiaviFatt, "").Trim.Split(",") 'memo la chiave della fattura
                    If If(ChiaveFattura, "").Trim <> "" AndAlso If(ChiaveFattura, "").Trim <> "null" Then
                        Try
                            ' prima di iniziare il trasferimento di ogni singolo ordine faccio partire una transazione
                            TranData = DBData.BeginTransaction
                            ' Both transactions start before any read so that local and AS400
                            ' changes for this invoice roll back together on error.
                            TranDest = DBDest.BeginTransaction

                            ' Matches whole keys by wrapping both sides in commas. With
                            ' ListaKFattBollo "12,45" the text ",12,45," contains ",45," but not
                            ' ",4,". Parsing the key also turns " 045" into "45" before the match.
                            If ("," & ListaKFattBollo & ",").Contains("," & Integer.Parse(If(ChiaveFattura, "").Trim) & ",") Then
                                If Not FunzioniFatture.ApplicaBolloVirtuale(DBData, TranData, ChiaveFattura, True) Then Throw New Exception("er_ApplicaBollo_" & ChiaveFattura)
                            End If

                            ' A header whose Chiave is not positive is treated as not found.
                            objFattura = FunzioniFatture.RecuperaTestataFatturaVendita(DBData, TranData, Integer.Parse(If(ChiaveFattura, "").Trim))
                            If Not (objFattura.Chiave > 0) Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & If(ChiaveFattura, "").Trim)

                            ' The header is updated inside TranData and then read again at the
                            ' next call. All later steps therefore work on the values this update
                            ' wrote, not on the first copy.
                            If Not FunzioniFatture.AggiornaTestataFatturaVendita(DBData, TranData, DbDataRead, Integer.Parse(If(ChiaveFattura, "").Trim), False, "transfercontabilita", True, False, False, Not objFattura.EseguitoSuddCoan) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & If(ChiaveFattura, "").Trim)
                            objFattura = FunzioniFatture.RecuperaTestataFatturaVendita(DBData, TranData, Integer.Parse(If(ChiaveFattura, "").Trim))
                            If Not (objFattura.Chiave > 0) Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & If(ChiaveFattura, "").Trim)

                            'per risparmiare sulle chiamate al server
                            If If(objFattura.ClienteFatturazione, "").Trim <> "" Then
                                'verifico che il cliente fatturazione sia pieno

                                If hashEnti.ContainsKey(If(objFattura.ClienteFatturazione, "").Trim) Then
                                    'se è già presente in hash preso l'oggetto
                                    AnagraficaEnte = hashEnti.Item(If(objFattura.ClienteFatturazione, "").Trim) ' mell'hashtable key=cod elemento
                                Else
                                    ' altrimenti ricaricalo e lo aggiungo all'hash
                                    AnagraficaEnte = FunzioniElementi.PrelevaAnagraficaElementi(DbDataRead, If(objFattura.ClienteFatturazione, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                                    ' An element is cached in hashEnti only after its code proves
                                    ' non-empty, so later invoices for the same customer skip the
                                    ' lookup.
                                    If If(AnagraficaEnte.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & If(objFattura.ClienteFatturazione, "").Trim)
                                    hashEnti.Add(If(objFattura.ClienteFatturazione, "").Trim, AnagraficaEnte) 'lo aggiungo all'hash
                                End If
                            Else
                                'codice vuoto ...
                                Throw New Exception("er_vuoto_objFattura.ClienteFatturazione_" & objFattura.Chiave)
                            End If

                            ' Causale is looked up untrimmed here, while the fiscal reason and
                            ' register codes below are trimmed before lookup.
                            If Not hashCausali.ContainsKey(objFattura.Causale) Then Throw New Exception("er_hashCausali_" & objFattura.Causale)
                            objCausale = hashCausali.Item(objFattura.Causale) ' recupero oggetto causale
                            If If(objCausale.Codice, "").Trim = "" Then Throw New Exception("er_objCausale_" & objFattura.Causale)

                            If Not hashCausaliFisc.ContainsKey(If(objCausale.CausaleFiscale, "").Trim) Then Throw New Exception("er_hashCausaliCont_" & objCausale.CausaleFiscale)
                            objCausaleFisc = hashCausaliFisc.Item(If(objCausale.CausaleFiscale, "").Trim) ' recupero oggetto causaliFisc
                            If If(objCausaleFisc.Codice, "").Trim = "" Then Throw New Exception("er_objCausaleFisc_" & If(objCausale.CausaleFiscale, "").Trim)

                            If Not hashRegIva.ContainsKey(If(objCausaleFisc.CodRegIva, "").Trim) Then Throw New Exception("er_hashRegIva_" & objCausaleFisc.CodRegIva)
                            objRegIva = hashRegIva.Item(If(objCausaleFisc.CodRegIva, "").Trim) ' recupero oggetto reg iva
                            If If(objRegIva.Codice, "").Trim = "" Then Throw New Exception("er_ObjRegIva_" & If(objCausaleFisc.CodRegIva, "").Trim)

                            ' Reset per invoice so that a bank found for the previous invoice is
                            ' not reused.
                            aBI = ""
                            aCAB = ""
                            aDescBanca = "."

                            ' The bank on the invoice takes priority. Otherwise the customer's
                            ' bank from its financial attributes is used. With neither, ABI and
                            ' CAB stay empty.
                            If objFattura.Chiave > 0 AndAlso If(objFattura.BancaCliente, "").Trim <> "" Then


                                objBanca = Me.FunzioniAnagrafiche.RecuperaBanca(DbDataRead, objFattura.BancaCliente)

                                ' A bank code that resolves to no record aborts the invoice. The
                                ' message names the bank, the invoice key and the customer.
                                If If(objBanca.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaBanca_" & objFattura.BancaCliente & "_kFat_" & objFattura.Chiave & "_Ele_" & AnagraficaEnte.Codice)

                                aBI = objBanca.Abi
                                aCAB = objBanca.Cab
                                aDescBanca = objBanca.Descrizione


                            ElseIf If(AnagraficaEnte.AttributiFinanziari.Banca, "").Trim <> "" Then

                                objBanca = Me.FunzioniAnagrafiche.RecuperaBanca(DbDataRead, AnagraficaEnte.AttributiFinanziari.Banca)

                                If If(objBanca.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaBanca_" & AnagraficaEnte.AttributiFinanziari.Banca & "_kFat_" & objFattura.Chiave & "_Ele_" & AnagraficaEnte.Codice)

                                aBI = objBanca.Abi
                                aCAB = objBanca.Cab
                                aDescBanca = objBanca.Descrizione

                            End If

                            If aBI <> "" OrElse aCAB <> "" Then aDescBanca = ""

                            'se ho già trasferito annullo prima il movimento di dare in AS400
                            If Not AS400_ACG_Transf_ann(DBDest, TranDest, LibreriaAS400, If(objFattura.NumeroFattura, "").Trim, CInt(objFattura.DataFattura.ToString.Substring(0, 4))) Then
                                Throw New Exception("er_AS400_ACG_Transf_ann")
                            End If

                            'determino il numeroregistrazione
                            Dim NumeroRegistrazione As Integer = 0
                            ' The next registration number is the highest NUREG for the invoice
                            ' year plus one, e.g. 41 gives 42. When the year has no rows, MAX
                            ' returns NULL and the number stays 0. The read runs inside TranDest.
                            strSQL = "SELECT MAX(NUREG) FROM "
                            If LibreriaAS400 <> "" Then strSQL = strSQL & LibreriaAS400 & "."
                            strSQL = strSQL & "GVCO200F WHERE AARIF=" & objFattura.DataFattura.ToString.Substring(0, 4)
                            cmdA = New OdbcCommand(strSQL, DBDest, TranDest)
                            Dim res2 = cmdA.ExecuteScalar
                            If res2 IsNot DBNull.Value Then NumeroRegistrazione = Integer.Parse(res2) + 1

                            ' recupero le registrazioni contabili per la fattura
                            ListaCoGeFattura = FunzioniFatture.RecuperaListaCoGeFattura(DBData, TranData, objFattura.Chiave)
                            If ListaCoGeFattura Is Nothing OrElse ListaCoGeFattura.Count <= 0 Then Throw New Exception("er_RecuperaListaCoGeFattura_" & objFattura.Chiave)

                            ' recupero le registrazioni contabili per le imposte per la fattura
                            ListaCoGeImposteFat = FunzioniFatture.RecuperaListaCoGeImposteFat(DBData, TranData, objFattura.Chiave)
                            If ListaCoGeImposteFat Is Nothing OrElse ListaCoGeImposteFat.Count <= 0 Then Throw New Exception("er_RecuperaListaCoGeImposteFat_" & objFattura.Chiave)

                            ' Converts the invoice currency into the code written to CDVAL.
                            ValutaAS400 = CalcolaValuta(DbDataRead, objFattura.Valuta)

                            If ListaCoGeFattura.Count > 0 Then
                                ContoEnteSaldaco = ""
                                NumRiga = 1
                                Imponibile = Decimal.Zero
                                ' Rows follow list order. A line with a customer account becomes
                                ' the Testata row. Any other line becomes a counterpart row, with
                                ' debit and credit inverted for gift and payment-discount lines.
                                ' For example, a customer line, two counterpart lines and one tax
                                ' line give rows 1, 2, 3 and 4.
                                For Each objCoGeFatt As FunzioniFattureVendita.CoGeFattura In ListaCoGeFattura
                                    ' carico su AS400
                                    If Not (objCoGeFatt.ContoClie Is Nothing OrElse objCoGeFatt.ContoClie.Trim = "") Then
                                        'coge del cliente
                                        ContoEnteSaldaco = objCoGeFatt.ContoClie.Trim
                                        ' For an autoinvoice or reason code "AN", no customer or
                                        ' counterpart row is written. Only the account is kept,
                                        ' and the tax loop below writes AutoFatture rows with it.
                                        If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.AutoFattura OrElse objCausale.Codice = "AN" Then
                                            'solo nel caso non fosse autofattura inserisco qui il movimento contoContrPart
                                        Else
                                            'riga cliente
                                            If Not AS400_ACG_Transf_GVCO_ins(DBDest, TranDest, LibreriaAS400, objFattura.NumeroFattura, objFattura.DataFattura, objCausale, AnagraficaEnte, TipoMovContabile.Testata, NumeroRegistrazione, NumRiga, ContoEnteSaldaco, objCoGeFatt.Importo, Decimal.Zero, "", ValutaAS400, objFattura.Cambio, objFattura.ModalitaPagamento, aBI, aCAB, False, "", objCausaleFisc, objRegIva, objFattura.DataCompetenza) Then Throw New Exception("ER_contabilita_TESTATA")
                                            NumRiga += 1
                                        End If
                                    Else
                                        If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.AutoFattura OrElse objCausale.Codice = "AN" Then
                                            'solo nel caso non fosse autofattura inserisco qui il movimento contoContrPart
                                        Else
                                            'ri solo per controparti
                                            If objCoGeFatt.Omaggio Then
                                                ' Gift lines pass InvertiDareAvere True, so a
                                                ' counterpart that would be credit (A) is written as
                                                ' debit (D).
                                                If Not AS400_ACG_Transf_GVCO_ins(DBDest, TranDest, LibreriaAS400, objFattura.NumeroFattura, objFattura.DataFattura, objCausale, AnagraficaEnte, TipoMovContabile.Contropartite, NumeroRegistrazione, NumRiga, If(objCoGeFatt.Contropartita, "").Trim, objCoGeFatt.Importo, Decimal.Zero, "", ValutaAS400, objFattura.Cambio, "", "", "", True, "", objCausaleFisc, Nothing, objFattura.DataCompetenza) Then Throw New Exception("ER_contabilita_CONTROPARTITA_OMAGGIO")
                                            ElseIf objCoGeFatt.ScPag Then
                                                If Not AS400_ACG_Transf_GVCO_ins(DBDest, TranDest, LibreriaAS400, objFattura.NumeroFattura, objFattura.DataFattura, objCausale, AnagraficaEnte, TipoMovContabile.Contropartite, NumeroRegistrazione, NumRiga, If(objCoGeFatt.Contropartita, "").Trim, objCoGeFatt.Importo, Decimal.Zero, "", ValutaAS400, objFattura.Cambio, "", "", "", True, "", objCausaleFisc, Nothing, objFattura.DataCompetenza) Then Throw New Exception("ER_contabilita_CONTROPARTITA_SCONTOPAG")
                                            Else
                                                If Not AS400_ACG_Transf_GVCO_ins(DBDest, TranDest, LibreriaAS400, objFattura.NumeroFattura, objFattura.DataFattura, objCausale, AnagraficaEnte, TipoMovContabile.Contropartite, NumeroRegistrazione, NumRiga, If(objCoGeFatt.Contropartita, "").Trim, objCoGeFatt.Importo, Decimal.Zero, "", ValutaAS400, objFattura.Cambio, "", "", "", False, "", objCausaleFisc, Nothing, objFattura.DataCompetenza) Then Throw New Exception("ER_contabilita_CONTROPARTITA")
                                            End If
                                            NumRiga += 1

                                        End If

                                    End If
                                Next
                                ' Each tax line gives exactly one row. For autoinvoices it uses
                                ' the stored customer account and the VAT register; otherwise it
                                ' uses the line's own VAT account and no register.
                                If ListaCoGeImposteFat.Count > 0 Then

                                    For Each objCoGeImpFatt As FunzioniFattureVendita.CoGeImposteFat In ListaCoGeImposteFat
                                        If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.AutoFattura OrElse objCausale.Codice = "AN" Then
                                            'solo nel caso di autofattura inserisco qui il movimento di iva
                                            If Not AS400_ACG_Transf_GVCO_ins(DBDest, TranDest, LibreriaAS400, objFattura.NumeroFattura, objFattura.DataFattura, objCausale, AnagraficaEnte, TipoMovContabile.AutoFatture, NumeroRegistrazione, NumRiga, If(ContoEnteSaldaco, "").Trim, objCoGeImpFatt.Importo, objCoGeImpFatt.Imposta, objCoGeImpFatt.CodIva, ValutaAS400, objFattura.Cambio, "", "", "", False, "", objCausaleFisc, objRegIva, objFattura.DataCompetenza) Then Throw New Exception("ER_contabilita_TESTATA")
                                        Else
                                            'altrimenti è il movimento di iva standard                            
                                            If Not AS400_ACG_Transf_GVCO_ins(DBDest, TranDest, LibreriaAS400, objFattura.NumeroFattura, objFattura.DataFattura, objCausale, AnagraficaEnte, TipoMovContabile.IVA, NumeroRegistrazione, NumRiga, If(objCoGeImpFatt.ContoIva, "").Trim, objCoGeImpFatt.Importo, objCoGeImpFatt.Imposta, objCoGeImpFatt.CodIva, ValutaAS400, objFattura.Cambio, "", "", "", False, "", objCausaleFisc, Nothing, objFattura.DataCompetenza) Then Throw New Exception("ER_contabilita_IVA")
                                        End If
                                        ' Placed outside the If so that both branches advance the
                                        ' row number.
                                        NumRiga += 1
                                    Next
                                End If
                            End If


                            ' salvo il flag di trasf contabilita
                            If Not FunzioniFatture.SettaFlagSentContabilita(DBData, TranData, objFattura.Chiave, True) Then Throw New Exception("er_SettaFlagSentContabilita_" & objFattura.Chiave)

                            'se è stato fatto il trasferimento contabile, e lo state a solo default iniziale ---> genero scadenziario e passo state ad emessa
                            ok = True

                            ' The schedule is regenerated only when every existing entry has
                            ' AvanzamentoPagamento "N" and no reminder level. An empty list also
                            ' qualifies. A single entry with a different state or a reminder level
                            ' leaves the schedule and payment state untouched.
                            ListaSchede = FunzioniScadenziari.PrelevaScadenzeFattura(DBData, TranData, objFattura.Chiave, FunzioniScadenziari.TipoScadenziario.Cliente)
                            For Each Schede As FunzioniScadenziari.Scadenza In ListaSchede
                                If Schede.AvanzamentoPagamento <> "N" OrElse Schede.LivelloSoll > 0 Then
                                    ok = False
                                    Exit For
                                End If
                            Next
                            If ok Then
                                If Not FunzioniScadenziari.InserisciScadenziario(DbDataRead, DBData, TranData, objFattura.Chiave, FunzioniScadenziari.TipoScadenziario.Cliente) Then Throw New Exception("er_InserisciScadenziarioFatturaVendita_" & objFattura.Chiave)
                                If Not FunzioniFatture.SettaAvanzamentoPagamentoTestataFatturaVendita(DBData, TranData, objFattura.Chiave, FunzioniFattureVendita.StatoPagamentoFattura.EmessaScadenza) Then Throw New Exception("er_SettaAvanzamentoPagamentoTestataFatturaVendita_" & objFattura.Chiave)
                            End If

                            ' concludo la transazione
                            TranDest.Commit()
                            ' The AS400 side commits first, then the local side. After these calls
                            ' the invoice counts as transferred, even if the progress update below
                            ' fails.
                            TranData.Commit()
                            cont += 1
                            If ChiaveTask > 0 Then
                                ' A failure here is raised inside the per-invoice Try. It is
                                ' logged like any invoice error, and the loop goes on with the
                                ' next key.
                                If Not FunzionalitaPWB.aggJobMonitorState(DBsys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, cont & "-" & If(ListaChiaviFatt, "").Trim.Split(",").Count, "") Then
                                    Errore = "er_aggJobMonitorState"
                                    Throw New Exception("er_aggJobMonitorState")
                                End If
                            End If
                        Catch ex As Exception
                            Utility.LogRecord(ex, "AS400_ACG")
                            ' A committed or finished transaction has no Connection, so these
                            ' checks skip the rollback after a successful commit. They also skip
                            ' it for a transaction that was never started.
                            If TranData IsNot Nothing AndAlso TranData.Connection IsNot Nothing Then TranData.Rollback()
                            If TranDest IsNot Nothing AndAlso TranDest.Connection IsNot Nothing Then TranDest.Rollback()
                        End Try
                    End If
                Next
            End If
            ' Reached even when some invoices failed. The Finally block below repeats the close
            ' only if the connection is still open.
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "AS400_ACG")
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Builds and runs one INSERT into GVCO200F inside the caller's AS400 transaction. Returns
    ''' False on any exception after logging it, and every caller turns False into an error for the
    ''' whole invoice. DataFattura and DataCompetenza must be eight-digit yyyyMMdd values, and
    ''' NumeroFattura must parse as a Long. Otherwise Substring or Parse throws.
    ''' </summary>
    Private Function AS400_ACG_Transf_GVCO_ins(ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction, _
                                               ByVal LibreriaContabilita As String, _
                                               ByVal NumeroFattura As String, ByVal DataFattura As Integer, _
                                               ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita, _
                                               ByVal ObjIntestatario As FunzioniElementi.AnagraficaElementi, _
                                               ByVal TipoMovContabile As TipoMovContabile, _
                                               ByVal NumeroRegistrazione As Integer, ByVal NumRiga As Integer, _
                                               ByVal CodConto As String, _
                                               ByVal Imponibile As Decimal, ByVal Imposta As Decimal, _
                                               ByVal AssoggIVA As String, ByVal ValutaAS As String, ByVal Cambio As Decimal, _
                                               ByVal ModalitaPagamento As String, ByVal BancaABI As String, ByVal BancaCAB As String, _
                                               ByVal InvertiDareAvere As Boolean, ByVal CodiceDivisione As String, _
                                               ByVal objCausaleFisc As FunzioniAnagrafiche.CausaleContabile, _
                                               ByVal ObjRegIva As FunzioniAnagrafiche.RegistroIVA, _
                                               ByVal DataCompetenza As Integer) As Boolean
        Dim strSQL As String = ""
        Dim Parametri As New List(Of String)
        Try
            'estrae i vari campi dal file origine e li trasferisce al file destinazione
            '   prima la creazione della sintassi di transferimento quindi la sua esecuzione
            'estraggo le date nei vari formati
            Dim dataIns As Integer = DataFattura.ToString.Substring(6, 2) & DataFattura.ToString.Substring(4, 2) & DataFattura.ToString.Substring(2, 2)
            Dim aarif As Integer = DataFattura.ToString.Substring(2, 2) & DataFattura.ToString.Substring(4, 4)
            Dim TicoRegi As String = ""
            Dim DareAvere As String = ""

            Select Case TipoMovContabile
                Case TipoMovContabile.Testata : TicoRegi = "C" : If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then DareAvere = "A" Else DareAvere = "D"
                Case TipoMovContabile.Contropartite
                    TicoRegi = "G"
                    If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then DareAvere = "D" Else DareAvere = "A"
                Case TipoMovContabile.IVA : TicoRegi = "I" : If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then DareAvere = "D" Else DareAvere = "A"
                Case TipoMovContabile.AutoFatture : TicoRegi = "V" : If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then DareAvere = "D" Else DareAvere = "A"
            End Select
            ' Applied before the sign check. A gift counterpart on a normal invoice goes from A to
            ' D, and if its amount is also negative it returns to A.
            If InvertiDareAvere Then
                If DareAvere = "A" Then DareAvere = "D" Else If DareAvere = "D" Then DareAvere = "A"
            End If

            ' Amounts are written as absolute values, so a negative amount is carried only by
            ' swapping D and A here.
            If Imponibile < Decimal.Zero Then
                If DareAvere = "A" Then DareAvere = "D" Else If DareAvere = "D" Then DareAvere = "A"
            End If

            Dim Associazione As String = ObjIntestatario.Associazione

            Dim FLAURPRU As String = "V"
            Dim FLAUS1 As String = "S"
            Dim DesSuppl As String = ""
            ' Every row kind whose enum value is not zero gets the customer code as its extra
            ' description. A kind with value zero writes an empty one.
            If TipoMovContabile <> 0 Then
                DesSuppl = "CODICE CLIENTE: " & ObjIntestatario.Codice
            End If


            ' Values typed by users go through "?" markers, while numbers and fixed codes are
            ' written into the text. ODBC binds markers by position, so each Parametri.Add must
            ' stay in the same order as its "?" in the statement.
            strSQL = "INSERT INTO "
            If LibreriaContabilita <> "" Then strSQL = strSQL & LibreriaContabilita & "."
            strSQL = strSQL & "GVCO200F (ATG15, NRG15, NUG15,"
            strSQL = strSQL & "TIRCD,NUREG,RIREG,DAMOV,CONTO,DARAV,IMPRE,IMPES,CDIVA,TREGI,NREGI,CAUSA,DESUP,DADOC,NUDOC,"
            strSQL = strSQL & "CDVAL,CAMBI,AARIF,NURIF,COPAG,CBAAP,CAGAP,CATFI,FLVAL,FREDI,DAEFO,CDDVS,DTG15)"
            ' ATG15 starts empty, NRG15 at 0 and NUG15 as IMPORT. The cancellation helper later
            ' sets ATG15 to 'B'.
            strSQL = strSQL & " VALUES('',0,'IMPORT',"
            strSQL = strSQL & "'" & TicoRegi & "',"
            strSQL = strSQL & NumeroRegistrazione & ","
            strSQL = strSQL & NumRiga & ","
            strSQL = strSQL & dataIns & ","
            strSQL = strSQL & "?,"
            Parametri.Add(CodConto)
            strSQL = strSQL & "'" & DareAvere & "',"
            ' Rounded to six decimals and written unsigned. The comma-to-dot replace keeps the
            ' literal valid when the current culture uses a decimal comma.
            strSQL = strSQL & System.Math.Abs(System.Math.Round(Imponibile, 6)).ToString.Replace(",", ".") & ","
            strSQL = strSQL & System.Math.Abs(System.Math.Round(Imposta, 6)).ToString.Replace(",", ".") & ","
            strSQL = strSQL & "?,"
            Parametri.Add(AssoggIVA)
            ' The register code is split into its first character for TREGI and its second for
            ' NREGI, each filtered to alphanumerics. A one-character code makes Substring(1, 1)
            ' throw, so the insert returns False.
            If If(ObjRegIva.Codice, "").Trim <> "" Then
                strSQL = strSQL & "'" & Utility.ValidateString(If(ObjRegIva.Codice, "").Trim.ToString.Substring(0, 1), TelnoVan.TelnoVan.MatchType.SoloAlfaNum) & "',"
                strSQL = strSQL & "'" & Utility.ValidateString(If(ObjRegIva.Codice, "").Trim.ToString.Substring(1, 1), TelnoVan.TelnoVan.MatchType.SoloAlfaNum) & "',"
            Else
                strSQL = strSQL & "'',"
                strSQL = strSQL & "'',"
            End If
            strSQL = strSQL & "?,"
            Parametri.Add(If(objCausaleFisc.Codice, "").Trim)
            strSQL = strSQL & "?,"
            Parametri.Add(DesSuppl)
            strSQL = strSQL & dataIns & ","
            strSQL = strSQL & "?,"
            Parametri.Add(NumeroFattura)
            strSQL = strSQL & "?,"
            Parametri.Add(ValutaAS)
            ' The exchange rate is written signed, unlike the amounts, with the same rounding and
            ' decimal-point handling.
            strSQL = strSQL & System.Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            ' AARIF gets the four-digit year and NURIF the numeric invoice number. These are the
            ' fields the cancellation helper searches on.
            strSQL = strSQL & DataFattura.ToString.Substring(0, 4) & ","
            strSQL = strSQL & Long.Parse(NumeroFattura) & ","
            ' Payment method (COPAG) and, further down, the customer association with "AS" removed
            ' (CATFI) are filled only on the Testata row. Other rows write empty strings there,
            ' and no marker is added for them.
            If TipoMovContabile = FunzioniContabilita.TipoMovContabile.Testata Then
                strSQL = strSQL & "?,"
                Parametri.Add(ModalitaPagamento)
            Else
                strSQL = strSQL & "'',"
            End If
            strSQL = strSQL & "?,"
            Parametri.Add(BancaABI)
            strSQL = strSQL & "?,"
            Parametri.Add(BancaCAB)
            If TipoMovContabile = FunzioniContabilita.TipoMovContabile.Testata Then
                strSQL = strSQL & "?,"
                Parametri.Add(ObjIntestatario.Associazione.Replace("AS", ""))
            Else
                strSQL = strSQL & "'',"
            End If
            strSQL = strSQL & "'" & FLAURPRU & "',"
            strSQL = strSQL & "'" & FLAUS1 & "',"
            ' DAEFO is built like dataIns but by string concatenation, so the leading zero of the
            ' day is kept in the literal text.
            strSQL = strSQL & DataCompetenza.ToString.Substring(6, 2) & DataCompetenza.ToString.Substring(4, 2) & DataCompetenza.ToString.Substring(2, 2) & ","
            strSQL = strSQL & "?,"
            Parametri.Add(CodiceDivisione)
            ' DTG15 gets a fixed code only for company group "airp". Every other group writes an
            ' empty string.
            Select Case If(Me.Login.GruppoAzienda, "").Trim
                Case "airp" : strSQL = strSQL & "'LORVAVEL'"
                Case Else : strSQL = strSQL & "''"
            End Select
            strSQL = strSQL & ")"
            ' esecuzione

            Dim cmd As New OdbcCommand(strSQL, DBDest, DBDestTran)
            For Each Valore As String In Parametri
                ' A Nothing value is bound as an empty string, so no parameter is sent as NULL.
                cmd.Parameters.AddWithValue("?", If(Valore, ""))
            Next
            cmd.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "AS400_ACG")
            Return False
        End Try
    End Function


    ' CONTROLLO CHE L'ALIQUOTA IVA ESISTA  SU AS400
    Private Function AS400_ACG_TransfFor_CheckDati(ByRef DBdata As OdbcConnection, _
                                                ByVal ChiaveFattura As Integer, _
                                                ByVal hashCausali As SortedList, ByRef NumeroFattura As String) As String
        ' Returns an empty string when the supplier invoice passes the check. Otherwise it returns
        ' messages each prefixed with "<BR>", ready to append to a page. Any exception, including
        ' a header that is not found, gives "Errore generico" instead.
        Try
            Dim errore As String = ""
            Dim FunzioniFattureFornitore As New FunzioniFattureFornitore(Me.Login)
            Dim objFattura As FunzioniFattureFornitore.TestataFatturaFornitore
            objFattura = FunzioniFattureFornitore.RecuperaTestataFatturaFornitore(DBdata, ChiaveFattura)
            If Not (objFattura.Chiave > 0) Then Throw New Exception("er_TestataFattura_" & ChiaveFattura)

            ' The only check made: the fiscal reason (CausCont) must be non-empty.
            If If(objFattura.CausCont, "") = "" Then errore += "<BR>Causale fiscale su  " & objFattura.Numero & " non assegnata"

            Return errore
        Catch ex As Exception
            Utility.LogRecord(ex, "AS400_ACG_TransfFor_CheckDati")
            Return "Errore generico"
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's AS400 transaction, so the cancellations roll back with it. Returns
    ''' True even when no rows match.
    ''' </summary>
    Private Function AS400_ACG_TransfFor_ann(ByRef DBAS400 As OdbcConnection, ByRef DBAS400Tran As OdbcTransaction, _
                                       ByVal LibreriaContabilita As String, _
                                       ByVal NumFatturaOnlyNum As String, _
                                       ByVal CodConto As String, _
                                       ByVal AnnoFattura As Integer) As Boolean
        Try

            Dim strValore As String = ""
            Dim strSQL As String = ""

            'se la riga è già presente la segno come annullata
            strSQL = "SELECT NUREG FROM "
            If LibreriaContabilita <> "" Then strSQL = strSQL & LibreriaContabilita & "."
            ' Rows are found by invoice number, account and invoice year, and each match marks its
            ' whole registration (every NUREG line of that year) as cancelled. A non-numeric
            ' invoice number throws and returns False.
            strSQL = strSQL & "GVCO200F WHERE NURIF= " & Long.Parse(NumFatturaOnlyNum) & " AND CONTO=? AND AARIF=?"
            ' Both the search and the updates use the same connection and transaction. The reader
            ' stays open while each UPDATE runs.
            Dim comandoSQL As New OdbcCommand(strSQL, DBAS400, DBAS400Tran)
            comandoSQL.Parameters.AddWithValue("?", If(CodConto, ""))
            comandoSQL.Parameters.AddWithValue("?", AnnoFattura)
            Using Record As OdbcDataReader = comandoSQL.ExecuteReader()
            While (Record.Read())
                strSQL = "UPDATE "
                If LibreriaContabilita <> "" Then strSQL = strSQL & LibreriaContabilita & "."
                ' Cancelling sets ATG15 to 'B' on all rows sharing the found registration number
                ' in that year. A registration found through several matching rows is simply
                ' marked more than once.
                strSQL = strSQL & "GVCO200F SET ATG15='B' WHERE NUREG=" & Record("NUREG") & " AND AARIF=?"
                comandoSQL = New OdbcCommand(strSQL, DBAS400, DBAS400Tran)
                comandoSQL.Parameters.AddWithValue("?", AnnoFattura)
                comandoSQL.ExecuteNonQuery()
            End While
            End Using
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "AS400_ACG_TransfFor_ann")
            Return False
        End Try
    End Function
#End Region

End Class
