Imports System.Collections.Generic
Imports System.Data.Odbc
Imports PWKernel.FunzioniScadenziari

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Funzione che effettua il trasferimento dei dati in contabilità per i pagamenti clienti.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database Pegaso</param>
    ''' <param name="DBdataTran">Transazione Pegaso</param>
    ''' <param name="DBDest">Connessione al database contabile</param>
    ''' <param name="DBDestTran">Transazione contabilità</param>
    ''' <param name="ListaChiaviPagamenti">stringa contenente lista di chiavi testata pagamento separate da virgola</param>
    ''' <param name="Errore">Eventuale stringa di errore</param>
    ''' <returns>TRUE/FALSE</returns>
    Private Function GARROREL_WinLine_TransferToContabilita_PagClie(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction,
                                                           ByVal ListaChiaviPagamenti As String, ByRef Errore As String) As Boolean
        Dim Condizione As String = ""
        Try
            'dichiarazione e inizializzazioni classi
            Dim fnScad As New FunzioniScadenziari(Login)

            'inizializzazione hashTavle
            Dim HashCausaliVendita As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = FunzioniAnagrafiche.RecuperaHashCausaliVendita(DBdata, DBdataTran, "")
            Dim HashAssoggettamentoFiscale As SortedList = FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBdata, DBdataTran)
            Dim HashConvImp As Hashtable = WinLine_CaricaHashConvImposte(DBDest, DBDestTran, Login.Azienda)
            Dim HashconvValute As Hashtable = WinLine_CaricaHashConvVeluteEst(DBDest, DBDestTran, Login.Azienda)
            Dim HashPagamenti As Hashtable = WinLine_CaricaHashConvPagamenti(DBDest, Login.Azienda)
            Dim RsDest As OdbcCommand = Nothing

            Dim contaRegistrazioni = 1
            ' The registration number starts at one past the largest already in TRANS_REG_INCLIE,
            ' or at 1 when the table is empty and MAX returns DBNull. For example, a maximum of
            ' 120 makes the first payment 121. The read runs inside DBDestTran, so the numbers are
            ' only as unique as that transaction keeps them.
            Condizione = "SELECT MAX(Numeroregistrazione) FROM TRANS_REG_INCLIE"
            RsDest = New OdbcCommand(Condizione, DBDest, DBDestTran)
            Dim NumeroMax = RsDest.ExecuteScalar
            RsDest.Dispose()

            If NumeroMax IsNot DBNull.Value Then
                contaRegistrazioni = Integer.Parse(NumeroMax) + 1
            End If

            'ciclo le chiavi pagamenti e le inserisco nella tabella di esportazione per contabilità
            Dim VectPag() = ListaChiaviPagamenti.ToString.Split(",")
            For Each ChiavePagamento In VectPag
                ' CInt throws on an empty or non-numeric entry, for example after a trailing
                ' comma. The whole batch then returns False.
                Dim IdPagamento As Integer = CInt(ChiavePagamento)

                Dim StatoInvio = GARROREL_WinLine_TransferToContabilita_PagClie_Dati(DBdata, DBdataTran, DBDest, DBDestTran, IdPagamento, contaRegistrazioni,
                                                                                 HashCausaliVendita, HashAssoggettamentoFiscale, HashConvImp, HashconvValute)
                ' Any failure throws and ends the batch with False. Rows already inserted for
                ' earlier keys are not removed here. That is left to whoever owns DBDestTran and
                ' DBdataTran.
                If StatoInvio = StatoInvioContabilita.NonInviato Then Throw New Exception("er_GARROREL_WinLine_TransferToContabilita_PagClie_Dati_" & IdPagamento)

                ' The sent flag is written only after the rows are in the accounting tables. A
                ' failed export therefore leaves the payment unflagged.
                If Not fnScad.SettaFlagInviatoTestataPagamento(DBdata, DBdataTran, IdPagamento, StatoInvio) Then Throw New Exception("er_SettaFlagInviatoTestataPagamento_" & IdPagamento)

                ' Each payment header gets one registration number. Its header row, its _PA rows
                ' and its traceability rows all share it. The number advances here even when the
                ' header was already sent and nothing was written, so numbers can be skipped.
                contaRegistrazioni += 1
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "GARROREL_ExpMesonic")
            Errore = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Funzione che effettua la lettura dei dati e l'inserimento in contabilità per i pagamenti clienti.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database Pegaso</param>
    ''' <param name="DBdataTran">Transazione Pegaso</param>
    ''' <param name="DBDest">Connessione al database contabile</param>
    ''' <param name="DBDestTran">Transazione contabilità</param>
    ''' <param name="ChiaveTestataPagamento">Chiave del pagamento</param>
    ''' <param name="contaRegistrazioni">Contatore registrazioni</param>
    ''' <param name="HashCausaliVendita">Lista causali di vendita</param>
    ''' <param name="HashAssoggettamentoFiscale">Lista assoggettamento fiscale</param>
    ''' <param name="HashConvImp">Lista conversione imposte</param>
    ''' <param name="HashconvValute">lista conversione valuta</param>
    ''' <returns>Stato di invio in contabilità</returns>
    Private Function GARROREL_WinLine_TransferToContabilita_PagClie_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction,
                                                              ByVal ChiaveTestataPagamento As Integer, ByRef contaRegistrazioni As Integer, _
                                               ByVal HashCausaliVendita As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita),
                                               ByVal HashAssoggettamentoFiscale As SortedList,
                                               ByVal HashConvImp As Hashtable, ByVal HashconvValute As Hashtable) As StatoInvioContabilita
        Try
            ' This defaults to Inviato. The non-effect path returns it unchanged, including when
            ' the header had already been sent.
            Dim StatoInvio As StatoInvioContabilita = StatoInvioContabilita.Inviato
            'Qua Gestireo i tre casi, pagamenti
            Dim fnScad As New FunzioniScadenziari(Login)
            Dim fnFatt As New FunzioniFattureVendita(Login)
            Dim fnPagam As New FunzioniModalitaPagamento(Login)
            Dim fnElem As New FunzioniElementi(Login)
            Dim fnPegasoWeb As New FunzioniPegasoWeb(Login)
            'recupero la testata pagamento
            Dim TestataPag = fnScad.RecuperaTestataPagamento(DBdata, DBdataTran, ChiaveTestataPagamento)
            ' A key of zero or less means the header was not found.
            If TestataPag.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataPagamento_" & ChiaveTestataPagamento)

            'verifico se la testata pagavemtno è legata ad un effetto
            Dim Effetto = fnScad.PrelevaEffettoDaTestataPagamento(DBdata, DBdataTran, ChiaveTestataPagamento)
            ' A payment header tied to an effect is exported as an effect instead. The header is
            ' passed along, and none of the payment rows below are written.
            If Effetto.Chiave > 0 Then
                StatoInvio = StatoInvioContabilita.NonInviato
                StatoInvio = GARROREL_WinLine_TransferToContabilita_RibaClie_Dati_Insert(DBdata, DBdataTran, DBDest, DBDestTran, Effetto, contaRegistrazioni,
                                                                                        HashAssoggettamentoFiscale, HashConvImp, HashconvValute, TestataPag)
                If StatoInvio = StatoInvioContabilita.NonInviato Then Throw New Exception("er_GARROREL_WinLine_TransferToContabilita_EffClie_Dati_Insert_" & Effetto.Chiave)
            Else

                'recupero i pagamenti
                Dim Pagamenti = fnScad.RecuperaListaPagamentiDaChiaveTestata(DBdata, DBdataTran, TestataPag.Chiave)
                If Pagamenti Is Nothing Then Throw New Exception("er_RecuperaListaPagamentiDaChiaveTestata_" & TestataPag.Chiave)

                'recupero anagrafica cliente cavi, se conto forzato prendo questo alrimeti cod cavi
                Dim AnagraficaCli = fnElem.PrelevaAnagraficaElementi(DBdata, DBdataTran, TestataPag.Cliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare,
                                                                     False, True, False, False, False)
                ' Concatenating with "" turns a Nothing code into an empty string before Trim.
                If (AnagraficaCli.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataPag.Cliente)
                Dim ParFin As FunzioniElementi.ParametriFinanziari = AnagraficaCli.AttributiFinanziari
                If (ParFin.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaPfin_" & AnagraficaCli.Codice)

                Dim ContoCli As String = ""
                ' A standard account on the financial parameters always takes precedence over the
                ' account built from the code.
                If (ParFin.ContoStandard & "").Trim <> "" Then
                    ContoCli = ParFin.ContoStandard
                Else
                    Select Case Login.Azienda
                        Case "GARROREL"
                            If AnagraficaCli.Tipo = "CLIENTE" Then
                                'Conto Clienti singolo per ogni SC, ribaltamento anche per il codice affari (c'è anche per i fornitori)
                                ContoCli = AnagraficaCli.Codice.Substring(0, 1) & "L" & AnagraficaCli.Codice.Substring(1, AnagraficaCli.Codice.Length - 1)
                            End If
                        Case Else
                            ContoCli = AnagraficaCli.Codice
                    End Select
                End If

                Dim Importo As Decimal = 0
                Dim TipoRegistrazione As String = "IN"

                'dati banca azienda di appoggio
                Dim BancaApp = fnPegasoWeb.RecuperaBancaAzienda(TestataPag.BancaAppoggio, True)
                If (BancaApp.CodiceBanca & "").Trim = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & TestataPag.BancaAppoggio)

                Dim DtScad As Integer = TestataPag.DataRegistrazione
                Dim KScad As Integer = 0
                Dim ContoBancaAz As String = ""
                Dim kpagam As Integer = 0
                ' Only the first payment is read, because Exit For ends the loop. Its deadline
                ' alone decides whether the whole registration is "INS". Its deadline must also
                ' exist, or the whole payment fails.
                For Each Pagam As Pagamento In Pagamenti
                    kpagam = Pagam.ChiaveScadenza
                    Dim Scad = fnScad.PrelevaScadenza(DBdata, DBdataTran, kpagam)
                    If Scad.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_" & kpagam)
                    'prendo il tipo di registrazione dle primo pagamento, x gestione Ins
                    If Scad.CausaleContabile = "INS" Then
                        TipoRegistrazione = "INS"
                    End If
                    Dim SoloCAmpiChiave As New Specialized.StringCollection

                    SoloCAmpiChiave.Add("CODICEAZIENDA='" & Login.Azienda & "'")
                    'imposto la banca aperta dalla prima scadenza, iocoisco che la scadenza sia sempre la stessa,
                    'potrebbe non esserci in caso di acconto, per questo recupero il dato banca azienda dalla testata del pagamento

                    ContoBancaAz = BancaApp.ContoCoge
                    If (ContoBancaAz & "").Trim = "" Then Throw New Exception("er_CONTOCOGE_BancaAzienda_" & TestataPag.BancaAppoggio & "_kScadenza_" & kpagam)

                    Exit For

                Next
                'Lascio dtscad come la dta di registrazione per tutti e 3 i casi
                Dim Segno As String = ContoCli
                Dim ImportoReg As Decimal = TestataPag.Importo
                Dim TipoImporto As String = "B"
                Dim contaRegistrazioneTRC As Integer = contaRegistrazioni
                Dim Tipoconto As Integer = 1 'cliente
                Dim NumPartita As Integer = 0
                Dim CoinCassaEff As String = "0"
                Dim RifOriginale As Decimal = 0
                Dim Protocollo As Integer = 0
                Dim ImportoValuta As Decimal = 0
                'cambio
                If Login.ValutaAzienda <> TestataPag.Valuta Then
                    'valuta estera cambio?

                    If HashconvValute.ContainsKey(TestataPag.Valuta & "") Then
                        Protocollo = HashconvValute.Item(TestataPag.Valuta & "")
                    End If
                    TipoImporto = "V"
                    Dim impCav As Decimal = 0
                    ImportoValuta = ImportoReg
                    ImportoReg = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, TestataPag.Valuta, TestataPag.DataDoc, _
                                                      ImportoReg, impCav)
                    ' A zero rate means no exchange rate was found. The payment fails rather than
                    ' export an amount of zero.
                    If impCav = 0 Then Throw New Exception("er_CambioUtilizzato")

                End If
                Dim inserito As Boolean = False

                Dim NumeroDocumento As String = ""

                ' Rows are written only for headers not yet sent. An already sent header writes
                ' nothing and still returns Inviato, so the caller sets the flag again and
                ' advances the counter.
                If TestataPag.Inviato = StatoInvioContabilita.NonInviato Then

                    'preparo la nota
                    Dim NotaCont As String = ""
                    NotaCont = TestataPag.Nota
                    ' The note is cut to 50 characters before it goes into the registration row.
                    If NotaCont.Length > 50 Then
                        NotaCont = NotaCont.Substring(0, 50)
                    End If

                    '05/04/2017-Funzione di insert generica WinLine_InsertTranReg
                    inserito = WinLine_InsertTranReg(DBDest, DBDestTran, "TRANS_REG_INCLIE", TipoRegistrazione, DtScad, ContoBancaAz, Segno, ImportoReg, contaRegistrazioni, Tipoconto, NumPartita,
                                     CoinCassaEff, RifOriginale, TestataPag.NumeroDoc, TestataPag.NumeroDoc, Protocollo, ImportoValuta, Nothing, "0", "0", NotaCont, Integer.Parse(DtScad.ToString.Substring(4, 2)))
                    ' The last argument of the insert above is the month, read from DtScad as an
                    ' eight digit yyyyMMdd number. For example, 20170405 gives "04", which is 4. A
                    ' shorter value makes Substring throw and fails the payment.
                    If Not inserito Then Throw New Exception("er_InsertTranMesoReg")
                    'qua insersco i dati di default sulla cliente x il pa
                    '31/10/2016 inserisco i dati sulla pa
                    For Each Pagam As Pagamento In Pagamenti
                        Dim Scad = fnScad.PrelevaScadenza(DBdata, DBdataTran, Pagam.ChiaveScadenza)
                        If Scad.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_" & Pagam.ChiaveScadenza)
                        Dim ImportoScad = Pagam.ValorePagato
                        Dim InsertFattura As Integer = 1 'prelevo la fattura associata leggo se è una nota accredito in caso decremento l'importo della 
                        ' This value is the kind of the _PA row. 0 is a credit note, 1 is an
                        ' invoice or an INS deadline with no invoice, 3 is an advance
                        ' (AvanzamentoPagamento "A"), and 2 is any other deadline with no invoice.
                        ' The traceability flag below reuses 2 and 3 and maps everything else to
                        ' 1.
                        If Scad.ChiaveFattura > 0 Then
                            Dim TstFattura = fnFatt.RecuperaTestataFatturaVendita(DBdata, DBdataTran, CInt(Scad.ChiaveFattura))
                            If TstFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Scad.ChiaveFattura)
                            Dim Causale = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, TstFattura.Causale)
                            If (Causale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & TstFattura.Causale)
                            If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                                InsertFattura = 0
                            Else
                                InsertFattura = 1
                            End If
                            ' The document number is the invoice number, a dash, and the
                            ' instalment order. For example, invoice 345, instalment 2 gives
                            ' "345-2".
                            NumeroDocumento = TstFattura.NumeroFattura & "-" & Scad.Ordine

                        ElseIf TipoRegistrazione = "INS" Then
                            '01/02/2017 inserisco anche gli INS solo se nn collegati alla fattura
                            InsertFattura = 1
                            NumeroDocumento = Scad.NumeroFattura

                        Else
                            If Scad.AvanzamentoPagamento = "A" Then
                                InsertFattura = 3
                            Else
                                InsertFattura = 2
                            End If
                            NumeroDocumento = Scad.NumeroFattura

                        End If

                        ' ImportoScad is the paid value as stored on the payment. Like
                        ' ImportoReg, it is converted to company currency, and the stored value
                        ' goes in the currency amount.
                        Dim ImportoScadValuta As Decimal = ImportoScad
                        If Login.ValutaAzienda <> TestataPag.Valuta Then
                            Dim cambioScad As Decimal = 0
                            ImportoScad = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, TestataPag.Valuta, TestataPag.DataDoc, ImportoScad, cambioScad)
                            If cambioScad = 0 Then Throw New Exception("er_CambioUtilizzato")
                        End If
                        inserito = WinLine_InsertTranReg_Pa(DBDest, DBDestTran, "TRANS_REG_INCLIE_PA", NumeroDocumento, ImportoScad, 0, contaRegistrazioni, _
                                                         InsertFattura, "", Protocollo, ImportoScadValuta)
                        If Not inserito Then Throw New Exception("er_InsertTranMesoReg_Pa")
                        'INSERISCO2 DATI DELLA TRACCIABILITA
                        Dim FlagIncassoPagamentoTRC As Integer = 1
                        ' Advance kinds 2 and 3 pass through to the traceability flag. Invoices,
                        ' credit notes and INS rows are recorded as 1.
                        If InsertFattura = 2 OrElse InsertFattura = 3 Then
                            'pagamento acconto
                            FlagIncassoPagamentoTRC = InsertFattura
                        Else
                            FlagIncassoPagamentoTRC = 1
                        End If
                        'inserisco i dati della tracciabilità
                        If Not WinLine_Tracciabilita_InsertTranReg(DBDest, DBDestTran, FlagIncassoPagamentoTRC, ContoCli, NumeroDocumento, DtScad, "EXP") Then Throw New Exception("er_WinLine_Tracciabilita_InsertTranReg_" & NumeroDocumento)

                    Next
                End If
            End If
            Return StatoInvio

        Catch ex As Exception
            Utility.LogRecord(ex, "GARROREL_ExpMesonic")
            ' Failures are only logged. The caller receives NonInviato and raises its own error
            ' with the payment key.
            Return StatoInvioContabilita.NonInviato
        End Try
    End Function
    ''' <summary>
    ''' Funzione che effettua il trasferimento dei dati in contabilità per gli effetti clienti.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database Pegaso</param>
    ''' <param name="DBdataTran">Transazione Pegaso</param>
    ''' <param name="DBDest">Connessione al database contabile</param>
    ''' <param name="DBDestTran">Transazione contabilità</param>
    ''' <param name="ListaChiaviEffetti">stringa contenente lista di chiavi effetto separate da virgola</param>
    ''' <param name="Errore">Eventuale stringa di errore</param>
    ''' <returns>TRUE/FALSE</returns>
    Private Function GARROREL_WinLine_TransferToContabilita_RibaClie(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDest As OdbcConnection, _
                                                             ByRef DBDestTran As OdbcTransaction,
                                                           ByVal ListaChiaviEffetti As String, ByRef Errore As String) As Boolean
        Dim Condizione As String = ""
        Try
            'dichiarazione e inizializzazioni classi
            Dim fnScad As New FunzioniScadenziari(Login)

            'inizializzazione hashTavle
            Dim HashCausaliVendita As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = FunzioniAnagrafiche.RecuperaHashCausaliVendita(DBdata, DBdataTran, "")
            Dim HashAssoggettamentoFiscale As SortedList = FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBdata, DBdataTran)
            Dim HashConvImp As Hashtable = WinLine_CaricaHashConvImposte(DBDest, DBDestTran, Login.Azienda)
            Dim HashconvValute As Hashtable = WinLine_CaricaHashConvVeluteEst(DBDest, DBDestTran, Login.Azienda)
            Dim HashPagamenti As Hashtable = WinLine_CaricaHashConvPagamenti(DBDest, Login.Azienda)
            Dim RsDest As OdbcCommand = Nothing

            Dim contaRegistrazioni = 1
            ' Effects take their numbers from the same TRANS_REG_INCLIE sequence as customer
            ' payments. Both paths therefore draw from one numbering.
            Condizione = "SELECT MAX(Numeroregistrazione) FROM TRANS_REG_INCLIE"
            RsDest = New OdbcCommand(Condizione, DBDest, DBDestTran)
            Dim NumeroMax = RsDest.ExecuteScalar
            RsDest.Dispose()

            If NumeroMax IsNot DBNull.Value Then
                contaRegistrazioni = Integer.Parse(NumeroMax) + 1
            End If

            'ciclo le chiavi effetti e le inserisco nella tabella di esportazione per contabilità
            Dim VectEff() = ListaChiaviEffetti.ToString.Split(",")
            For Each ChiaveEffetto In VectEff
                Dim IdEffetto As Integer = CInt(ChiaveEffetto)

                Dim StatoInvio = GARROREL_WinLine_TransferToContabilita_RibaClie_Dati(DBdata, DBdataTran, DBDest, DBDestTran, IdEffetto, contaRegistrazioni,
                                                                                HashAssoggettamentoFiscale, HashConvImp, HashconvValute)
                If StatoInvio = StatoInvioContabilita.NonInviato Then Throw New Exception("er_GARROREL_WinLine_TransferToContabilita_RibaClie_Dati_" & IdEffetto)

                ' As with payments, the effect is flagged only after its rows have been written.
                If Not fnScad.SettaFlagInviatoEffetto(DBdata, DBdataTran, IdEffetto, StatoInvio) Then Throw New Exception("er_SettaFlagInviatoEffetto_" & IdEffetto)
                contaRegistrazioni += 1
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "GARROREL_ExpMesonic")
            Errore = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Funzione che effettua la lettura dei dati e l'inserimento in contabilità per gli effetti clienti.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database Pegaso</param>
    ''' <param name="DBdataTran">Transazione Pegaso</param>
    ''' <param name="DBDest">Connessione al database contabile</param>
    ''' <param name="DBDestTran">Transazione contabilità</param>
    ''' <param name="ChiaveEffetto">Chiave dell'effetto da esportare</param>
    ''' <param name="contaRegistrazioni">Contatore registrazioni</param>
    ''' <param name="HashAssoggettamentoFiscale">Lista assoggettamento fiscale</param>
    ''' <param name="HashConvImp">Lista conversioni imposte</param>
    ''' <param name="HashconvValute">Lista conversioni valute</param>
    ''' <returns>Stato di invio in contabilità</returns>
    Private Function GARROREL_WinLine_TransferToContabilita_RibaClie_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDest As OdbcConnection, ByRef DBDestTran As OdbcTransaction,
                                                              ByVal ChiaveEffetto As Integer, ByRef contaRegistrazioni As Integer,
                                               ByVal HashAssoggettamentoFiscale As SortedList,
                                               ByVal HashConvImp As Hashtable, ByVal HashconvValute As Hashtable) As StatoInvioContabilita

        Try
            Dim fnScad As New FunzioniScadenziari(Login)
            Dim StatoInvio As StatoInvioContabilita
            Dim Effetto = fnScad.PrelevaEffetto(DBdata, DBdataTran, ChiaveEffetto)
            ' A key of zero or less means the effect was not found.
            If Effetto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataPagamento_" & ChiaveEffetto)

            ' A directly exported effect has no payment header, so Nothing is passed in its place.
            StatoInvio = GARROREL_WinLine_TransferToContabilita_RibaClie_Dati_Insert(DBdata, DBdataTran, DBDest, DBDestTran, Effetto, contaRegistrazioni, _
                                                                                 HashAssoggettamentoFiscale, HashConvImp, HashconvValute, Nothing)
            If StatoInvio = StatoInvioContabilita.NonInviato Then Throw New Exception("er_GARROREL_WinLine_TransferToContabilita_RibaClie_Dati_" & Effetto.Chiave)

            Return StatoInvio
        Catch ex As Exception
            Utility.LogRecord(ex, "GARROREL_ExpMesonic")
            ' Failures are only logged. The caller receives NonInviato and raises its own error
            ' with the effect key.
            Return StatoInvioContabilita.NonInviato
        End Try
    End Function

End Class
